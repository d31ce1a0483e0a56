' Handles the main form's startup and shutdown. On first activation, InitFinal shows the form,
' suspends painting of the list, loads data and passes the command-line arguments to
' EvaluateCommandLine. It then resumes painting and builds the menus. EvaluateCommandLine sorts
' each argument into a picture file, a folder, an import source or an option, then loads the
' folder tree and the picture list and sets focus on one of the two trees. ShowInfo keeps a start
' counter in settings. On closing, the user confirms, edits are saved, and DeleteUndo counts and
' then deletes the backups held by undo and redo entries.
Option Compare Text
Option Strict Off
Option Explicit On

Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsSearch
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro
Imports LibBrabeTro.clsFTPWebDav
Imports System.Text.RegularExpressions
Imports System.Security.Principal
Imports TWAINWorkingGroup
Imports System.IO
Imports System.IO.Compression
Imports prjFTP

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' Set once InitFinal has finished its loading steps, so later calls skip them.
    ''' EvaluateCommandLine also reads it to tell the first run from later ones.
    ''' </summary>
    Private _Initialized As Boolean

#Region " Check for info "
    ''' <summary>
    ''' Under a debugger this is skipped unless the -sl argument is given, and the start counter is
    ''' then not incremented either.
    ''' </summary>
    Private Sub ShowInfo()
        If Debugger.IsAttached AndAlso Not My.Application.CommandLineArgs.Contains("-sl") Then Exit Sub

        Dim TimesStarted As Integer = CInt(GetSetting("PhotoPrinter", "Settings", "TimesStarted", "0", ""))

        ' The dialog appears when the stored version differs from AppVersion or the start count is
        ' a multiple of 15. On a first start the count is 0, and 0 Mod 15 = 0, so the dialog shows
        ' without the donation prompt. A count of 30 shows both.
        If GetSetting("PhotoPrinter", "Settings", "LastVersion", "", "") <> AppVersion OrElse TimesStarted Mod 15 = 0 Then
            If TimesStarted >= 15 Then
                MsgBox(GetLang("pleaseDonate", "Bitte spenden Sie!", Me))
            End If

            ' The dialog's blnCallInitLang and blnShowLanguage flags are changed only for this
            ' showing and set back right after ShowDialog returns.
            frmInfo.blnCallInitLang = False
            frmInfo.Initlang("")
            frmLanguage.Initlang("")

            frmInfo.blnShowLanguage = True
            frmInfo.ShowDialog()
            frmInfo.blnCallInitLang = True
            frmInfo.blnShowLanguage = False

            'Register ShellExt and Autostart if necessary.
            If CBool(GetSetting("PhotoPrinter", "Settings", "RegShellExt", "False", "")) AndAlso Not CBool(frmInfo.chkShellExt.Tag) Then
                ' Each registration below runs only when its setting asks for it and the matching
                ' checkbox Tag in the info dialog does not convert to True. A Tag that CBool
                ' cannot convert throws.
                mnuRegisterShellExtension_Click(Nothing, Nothing)
            End If

            If CBool(GetSetting("PhotoPrinter", "Settings", "RegAutoPlay", "False", "")) AndAlso Not CBool(frmInfo.chkAutoPlay.Tag) Then
                mnuAddAutoPlayHandler_Click(Nothing, Nothing)
            End If

            If CBool(GetSetting("PhotoPrinter", "Settings", "RegSendTo", "False", "")) AndAlso Not CBool(frmInfo.chkSendTo.Tag) Then
                RegisterSendTO(False)
            End If

            If CBool(GetSetting("PhotoPrinter", "Settings", "RegDesktopLink", "False", "")) AndAlso Not CBool(frmInfo.ChkAddLink.Tag) Then
                clsCreateDesktopLink.CreateDesktopLink()
            End If

            CheckForWIAAut()

            ' The version is stored last, so the dialog does not return for this version until the
            ' count reaches the next multiple of 15.
            SaveSetting("PhotoPrinter", "Settings", "LastVersion", AppVersion)

        End If

        ' This check runs on every start, independent of the dialog above. It applies on a 64-bit
        ' system or on a platform that is none of the three Win32 IDs.
        Dim blnIs64Bit As Boolean = clsApi.Is64Bit()
        With Environment.OSVersion
            If blnIs64Bit OrElse (.Platform <> PlatformID.Win32NT AndAlso .Platform <> PlatformID.Win32S AndAlso .Platform <> PlatformID.Win32Windows) Then
                ' IndexOf is a plain substring test, so any install folder below local application
                ' data matches. Only a Yes answer stores Update64, so after No the question comes
                ' back on the next start.
                If My.Application.Info.DirectoryPath.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)) <> -1 AndAlso _
                    Not CBool(GetSetting("PhotoPrinter", "Settings", "Update64", False, "")) Then
                    If MessageBox.Show(GetLang("OSPlatform32In64", "Dies is die 32 Bit Version von Photoprinter!" & vbNewLine & _
                                               "Ich empfehle Ihnen, die 64 Bit Version zu installieren." & vbNewLine & _
                                               "Möchten Sie die 64 Bit Version installieren?", Me), _
                                       "Wrong OS", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                        ' A failure to start the link is shown in a message box rather than
                        ' raised, so Update64 is still saved.
                        Try
                            Process.Start("http://photoprinter.example/Publish64_02/BrabeTro64.application")
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                        SaveSetting("PhotoPrinter", "Settings", "Update64", CStr(True))
                    End If
                End If
            End If
        End With

        ' The counter grows on every start that gets here, whether or not a dialog was shown.
        SaveSetting("PhotoPrinter", "Settings", "TimesStarted", CStr(TimesStarted + 1))
    End Sub

#End Region

    ''' <summary>
    ''' Runs the startup sequence once. gShutdown is checked again after the loading steps, so a
    ''' close requested while they pump messages ends the sequence early.
    ''' </summary>
    Private Sub InitFinal()
        Dim lngStart As Long = Now.Ticks
        Dim sp As TimeSpan
        Dim blnUpdating As Boolean

        If Not _Initialized Then
            Try
                gStatus = "frmMain.InitFinal Initializing on Activate"

                If gShutdown Then Exit Sub

                'At this point we want to make our UI visible, but answer message 
                ' pumps in order to stay responsive. 
                Me.Show()
                Me.BringToFront()

                'This code makes it possible to load a bunch of items 
                ' and then display them 'all at once.'
                Listview.BeginUpdate()
                ' Records that BeginUpdate is active, so the Catch calls EndUpdate only when it is
                ' needed and the two calls stay paired.
                blnUpdating = True


                sp = New TimeSpan(Now.Ticks - lngStart)
                lngStart = Now.Ticks

                'Initialize Treeview and load the INI-file
                InitData(Nothing)

                sp = New TimeSpan(Now.Ticks - lngStart)
                lngStart = Now.Ticks

                ' Arguments are applied after InitData, because they set the initial folder and
                ' the list contents that EvaluateCommandLine then loads.
                EvaluateCommandLine(My.Application.CommandLineArgs)

                sp = New TimeSpan(Now.Ticks - lngStart)
                lngStart = Now.Ticks

                ' Set before the remaining steps, so an exception in them does not cause a second
                ' full initialization on the next call.
                _Initialized = True

                If gShutdown Then Exit Sub
                'All items are added, so tell listview to paint them all 'at once'.
                Listview.EndUpdate()
                blnUpdating = False
                ' Columns are sized to their content only after painting resumes, when all items
                ' are present.
                Listview.AutoResizeColumns(System.Windows.Forms.ColumnHeaderAutoResizeStyle.ColumnContent)

                SetStatusLabel(GetLang("LoadFinished", "Laden des StartFormulars beendet", "general"))

                enableMenus()

                'Initialize Favoritemenu
                InitFav()
                InitFav(Nothing)

                sp = New TimeSpan(Now.Ticks - lngStart)

            Catch ex As Exception
                ' Restores painting if the error came between BeginUpdate and EndUpdate. During
                ' shutdown the error is dropped without being reported.
                If blnUpdating Then Listview.EndUpdate()
                If gShutdown Then Exit Sub
                HandleError(ex, "frmMain.InitFinal")
            End Try

        End If
    End Sub

#Region "Evaluate commandline (PhotoPrinter Context)"

    ''' <summary>
    ''' An existing file argument is remembered as the picture to select and is collected. An
    ''' existing folder becomes the tree's initial folder. -i or -connect switches to import mode,
    ''' where a non-option argument is the drive or folder to import from. -u removes the
    ''' registrations and ends the process. The tree and list are then loaded, and focus goes to the
    ''' folder tree or the data tree.
    ''' </summary>
    Friend Sub EvaluateCommandLine(ByRef CommandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String))
        ' An argument that starts with a dash is an option. Options not recognised below are ignored.
        Static r As New Regex("^-\w+")
        Dim lngStart As Long = Now.Ticks
        Dim sp As TimeSpan
        Dim blnLoadData As Boolean
        Dim blnImportWebCam As Boolean
        Dim blnNextItem As Boolean
        Dim blnSelectedPicture As Boolean

        Try
            Dim strDefaultDir As String = ""
            Dim strWIAImportDir As String = ""
            ' Starts as the picture from the last session. It is cleared whenever something else
            ' sets the initial folder, so a folder argument wins over the remembered picture.
            Dim strLastPic As String = GetSetting("PhotoPrinter", "Settings", "LastPic", "", "")
            Dim cLoad As New Specialized.StringCollection

            ' A folder already set on the tree takes precedence over the remembered picture.
            If Not String.IsNullOrEmpty(clsTV.InitialDir) Then
                strLastPic = ""
            End If

            gStatus = "frmMain.Evaluate CommandLine Commandline: " & Command()
            gStatus = "frmMain.Evaluate CommandLine Parsing Commandline"

            For Each arg As String In CommandLineArgs
                Try
                    ' After -connect, the very next argument is taken as it stands, even if it
                    ' looks like an option, and becomes the source for clsWIA.TransferImages.
                    If blnNextItem Then
                        strWIAImportDir = arg
                        blnNextItem = False

                    ElseIf Not r.IsMatch(arg) Then
                        ' In import mode every non-option argument is treated as a drive or
                        ' folder, even if it names a file.
                        If blnImportWebCam Then
                            ' A trailing separator is appended (and quotes removed) only when
                            ' missing, so "E:" becomes "E:\". An empty argument throws here, and
                            ' the empty Catch skips only this argument.
                            If arg.Substring(arg.Length - 1) <> Path.DirectorySeparatorChar Then arg = arg.Replace("""", "") & Path.DirectorySeparatorChar
                            strLastPic = ""
                            clsTV.InitialDir = arg
                            strDefaultDir = arg
                            gStatus = "frmMain.Evaluate CommandLine ImportDir " & arg

                        ElseIf (System.IO.File.Exists(arg)) Then
                            'Check file
                            strLastPic = arg
                            blnSelectedPicture = True
                            ' Every file argument is collected. Two or more switch the list to
                            ' show just these files, and blnSelectedPicture later steers focus to
                            ' the folder tree.
                            cLoad.Add(strLastPic)
                        ElseIf DirectoryExists(arg) Then
                            ' The tree and the list know a folder by its full path, without a trailing separator ("." keeps a root's own).
                            clsTV.InitialDir = Path.GetFullPath(Path.Combine(arg, "."))
                            strLastPic = ""
                        End If
                    ElseIf arg.ToLower = "-i" OrElse arg.ToLower = "-connect" Then
                        gStatus = "frmMain.Evaluate CommandLineImport!"
                        blnImportWebCam = True
                        If arg.ToLower = "-connect" Then
                            blnNextItem = True

                        End If
                    ElseIf arg.ToLower = "-u" Then
                        ' Removes the AutoPlay, WIA, shell-extension and SendTo registrations. End
                        ' then stops the process at once, so no close confirmation, settings save
                        ' or backup cleanup runs.
                        gStatus = "frmMain.Evaluate CommandLine Uninstall"
                        mnuRemoveAutoPlayHandler_Click(Nothing, Nothing)
                        mnuRemoveWIAHandler_Click(Nothing, Nothing)
                        mnuRemoveShellExtension_Click(Nothing, Nothing)
                        UnRegisterSendTO()

                        End 'We don't want to see these dumb little messageboxes, so just quit!
                    End If
                Catch
                End Try
            Next

            sp = New TimeSpan(Now.Ticks - lngStart)
            lngStart = Now.Ticks

            ' The list's LoadSystemHiddenTemporary flag is held True only for the loads in this
            ' method and is set back after them.
            Listview.LoadSystemHiddenTemporary = True
            gStatus = "frmMain.Evaluate CommandLine Load Tree"

            ' Remembers whether the data tree, rather than the folder tree, had focus in the last
            ' session. This decides which tree gets focus at the end.
            _blnDataTreeviewSelected = CBool(GetSetting("PhotoPrinter", "Settings", "blnDataTreeviewSelected", False, ""))
            If Not String.IsNullOrEmpty(strLastPic) Then

                ' A relative strLastPic is made a full path before the Uri is built.
                Dim uriLastPic As Uri = Nothing
                ' A plain name such as photo.jpg fails the absolute check. It is expanded against
                ' the current directory, for example to C:\Work\photo.jpg, and then becomes a file
                ' Uri.
                If Not Uri.TryCreate(strLastPic, UriKind.Absolute, uriLastPic) Then
                    strLastPic = Path.GetFullPath(strLastPic)
                    uriLastPic = New Uri(strLastPic)
                End If
                ' For a file, the tree opens the picture's folder. GetDirectoryName returns
                ' Nothing for a root such as C:\, and then the path itself is used.
                If uriLastPic.Scheme = Uri.UriSchemeFile Then
                    clsTV.InitialDir = Path.GetDirectoryName(strLastPic)
                    If clsTV.InitialDir Is Nothing Then
                        clsTV.InitialDir = strLastPic
                    End If
                ElseIf uriLastPic.Scheme = Uri.UriSchemeFtp Then
                    Dim ftpProps As New clsFTPWebDav.FTPProps(uriLastPic, "", "", Nothing, False, False, Nothing)
                    clsTV.InitialDir = ftpProps.GetDirectory
                End If

            End If

            Try
                ' On the first run, unless the data tree had focus last time or a picture was
                ' named, the tree's event is held back while loading. The Finally uses the same
                ' test, so the flag is cleared exactly when it was set, even if LoadTree throws.
                If Not _Initialized AndAlso Not _blnDataTreeviewSelected AndAlso Not blnSelectedPicture Then
                    clsTV.blnDontRaiseEvent = True
                End If

                ' With nodes already present, the tree goes to InitialDir. Otherwise the
                ' parameterless LoadTree is used.
                If clsTV.Nodes.Count > 0 Then
                    clsTV.LoadTree(clsTV.InitialDir)
                Else
                    clsTV.LoadTree()
                End If

            Finally
                If Not _Initialized AndAlso Not _blnDataTreeviewSelected AndAlso Not blnSelectedPicture Then
                    clsTV.blnDontRaiseEvent = False
                End If
            End Try
            DoEvents(0)

            sp = New TimeSpan(Now.Ticks - lngStart)
            lngStart = Now.Ticks

            gStatus = "frmMain.Evaluate CommandLine Load Listview"

            ' Fewer than two files, or import mode, lists a folder. Otherwise only the collected
            ' files are listed. For example, one file argument gives cLoad.Count = 1, so its
            ' folder is listed and that file selected.
            If cLoad.Count < 2 OrElse blnImportWebCam Then
                If Not blnImportWebCam Then
                    LoadListView(clsTV.InitialDir)
                    Try
                        'this is a hack!
                        _blnDontLoadLV = True
                        If Not String.IsNullOrEmpty(strLastPic) Then Listview.SelImagePath = strLastPic
                    Finally
                        _blnDontLoadLV = False
                    End Try
                Else
                    ' In import mode the pictures are copied into the folder the list currently
                    ' shows.
                    Dim imageDirectory As String = Listview.path
                    Dim strDcimUpper As String = Path.Combine(strDefaultDir, "DCIM")
                    Dim strDcimLower As String = Path.Combine(strDefaultDir, "dcim")

                    ' A camera-style drive is recognised by a DCIM folder in either spelling, and
                    ' the import is always given the upper-case path.
                    If DirectoryExists(strDcimUpper) OrElse DirectoryExists(strDcimLower) Then
                        gStatus = "frmMain.Evaluate CommandLine Call frmImport"
                        frmImport.ImportPicturesFromCamera(strDcimUpper, imageDirectory, Me)
                        DoEvents(100000)
                        LoadListView(imageDirectory)

                    ElseIf Not String.IsNullOrEmpty(strWIAImportDir) AndAlso mnuWIAScan.Enabled Then
                        ' At the start no folder is shown yet, and the pictures go into My Pictures (as clsWIA does).
                        If String.IsNullOrEmpty(imageDirectory) Then imageDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
                        clsWIA.TransferImages(strWIAImportDir, imageDirectory, False)
                        If Not String.IsNullOrEmpty(imageDirectory) Then LoadListView(imageDirectory)
                    Else

                        ' When neither applies, the list shows the import folder itself, or an
                        ' empty path if no folder argument was given.
                        LoadListView(strDefaultDir)
                    End If
                End If
            Else
                gStatus = "frmMain.Evaluate CommandLineLoad colFiles"
                Listview.LoadListView(cLoad)
                blnLoadData = True
            End If

            Listview.LoadSystemHiddenTemporary = False

            sp = New TimeSpan(Now.Ticks - lngStart)
            lngStart = Now.Ticks

            ' After a file list is loaded, _blnDontLoadLV stays raised through the focus changes
            ' below, so selecting a tree does not replace those files. It is cleared after them.
            If blnLoadData Then _blnDontLoadLV = True

            ' The data tree gets focus only if it had focus last time, no picture was named and no
            ' file list was loaded. It first waits until clsGrafics.IsDrawing drops to zero.
            If _blnDataTreeviewSelected AndAlso Not blnSelectedPicture AndAlso Not blnLoadData Then
                While clsGrafics.IsDrawing > 0
                    DoEvents(0)
                End While

                clsTVData.blnFirstFocus = True
                clsTVData.Select()
                SelectedContextMenu = clsTVData.CMnuPPData
            Else
                ' On the first run the data tree is selected briefly before the folder tree,
                ' unless a file list was loaded.
                If Not _Initialized AndAlso Not blnLoadData Then clsTVData.Select()
                If Not blnLoadData Then clsTV.blnFirstFocus = True
                If blnLoadData Then clsTV.blnLostFocus = False
                clsTV.Select()
                SelectedContextMenu = cmnuB
            End If
            _blnDontLoadLV = False

        Catch ex As Exception
            HandleError(ex, "frmMain.Evaluate CommandLine")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Runs only when FormClosing did not cancel. It writes the language settings, if any were
    ''' loaded, and then the general settings.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If LangSettings IsNot Nothing Then
            LangSettings.Save(LangSettingsPath)
        End If
        SaveSettings()
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Dim s2 As String = ""

        gStatus = "frmMain.FormClosing Start"
        gStatus = "frmMain.FormClosing" & vbNewLine & "StatusCache: " & gStatusCache & vbNewLine & "Console: " & s2
        gLog.WriteEntry("frmMain_FormClosing" & vbNewLine & "StatusCache: " & gStatusCache & vbNewLine & "Console: " & s2)

        ' No cancels the close. Yes sets gShutdown, which InitFinal checks so it stops its work,
        ' and then pumps messages before saving.
        If MessageBox.Show(GetLang("DoYouReallyWantToQuit", "Möchten sie wirklich das Programm beenden?", Me), "Quit",
                    MessageBoxButtons.YesNo, MessageBoxIcon.Stop, MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.Yes Then
            gShutdown = True
            DoEvents(10000000)


            ' Pending edits are saved before any backup is removed.
            mnuSaveAll_Click(sender, e)

            Dim x As Integer

            ' A counting pass runs first, and deletion happens only if something remains. For
            ' example, 2 undo backups, 0 redo and 1 .bak file give x = 3, so the deleting passes
            ' run.
            If ClsGlobal.Undo.Count > 0 OrElse ClsGlobal.Redo.Count > 0 OrElse colBakFiles.Count > 0 Then

                x = DeleteUndo(ClsGlobal.Undo, True) + DeleteUndo(ClsGlobal.Redo, True) + colBakFiles.Count

                If x > 0 Then
                    ' With blnCountOnly False these passes delete what the count found. The .bak
                    ' list and the home temporary files are then cleared.
                    If ClsGlobal.Undo IsNot Nothing Then DeleteUndo(ClsGlobal.Undo, False)
                    If ClsGlobal.Redo IsNot Nothing Then DeleteUndo(ClsGlobal.Redo, False)
                    DeleteBakFiles()
                    DeleteHomeTmp()
                End If
            End If

        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Walks an undo collection recursively. An entry with subitems recurses and adds the result. A
    ''' leaf that is not a Delete action and whose BakPath matches RegExBak is counted or deleted:
    ''' remote backups through FTPProps, local ones as a file or a whole folder. Returns the count
    ''' found; in delete mode this is always 0.
    ''' </summary>
    Private Function DeleteUndo(ByRef colUndo As clsCol.clsColUndo, ByVal blnCountOnly As Boolean) As Integer
        gStatus = "frmMain.DeleteUndo Start"
        Dim i As Integer = 0

        gStatusProgressbar.Value = 0
        gStatusProgressbar.Maximum = colUndo.Count
        gStatusProgressbar.Visible = True
        gStatusProgressbar.Child.Owner.Refresh()

        For Each item As clsUndo In colUndo
            If item.Subitems.Count > 0 Then
                i += DeleteUndo(item.Subitems, blnCountOnly)
            Else
                Try
                    Dim tmp As clsFTPWebDav.FTPProps = item.ftpPropsBak

                    ' Delete actions are skipped in both branches, and only paths matching
                    ' RegExBak are touched.
                    If item.ActionType <> clsUndo.EnumActionType.Delete _
                    AndAlso item.ftpPropsBak IsNot Nothing AndAlso _
                    RegExBak.IsMatch(item.BakPath) Then
                        Dim efiObj As ExtFileInfo = FileExistsExt(item.ftpPropsBak, "")
                        ' FileExistsExt gives Nothing when the remote backup is already gone, and
                        ' such an entry is neither counted nor deleted.
                        If efiObj Is Nothing Then
                            'Already deleted on serverside
                        ElseIf blnCountOnly Then
                            i += 1
                        Else
                            If efiObj.FileType = ExtFileInfo.ExtFileType.File Then
                                DeleteFile(item.ftpPropsBak)
                            Else
                                RemoveDirectory(item.ftpPropsBak, True)
                            End If
                        End If
                    ElseIf item.ActionType <> clsUndo.EnumActionType.Delete AndAlso Not String.IsNullOrEmpty(item.BakPath) _
                        AndAlso RegExBak.IsMatch(item.BakPath) Then

                        ' Files held open are released through RaiseCloseAllOpenFiles before
                        ' deletion. A failed delete is shown and the loop continues with the next
                        ' entry.
                        If Not DirectoryExists(item.BakPath) Then
                            If File.Exists(item.BakPath) Then
                                If blnCountOnly Then
                                    i += 1
                                Else
                                    Try
                                        RaiseCloseAllOpenFiles(Me, item.BakPath)
                                        File.Delete(item.BakPath)
                                    Catch ex As Exception
                                        MsgBox(ex.Message)
                                    End Try
                                End If
                            End If
                        Else
                            If blnCountOnly Then
                                i += 1
                            Else
                                Try
                                    RaiseCloseAllOpenFiles(Me, item.BakPath)
                                    Directory.Delete(item.BakPath, True)
                                Catch ex As Exception
                                    MsgBox(ex.Message & vbNewLine & item.BakPath)
                                End Try
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' An error on one entry is reported, and the remaining entries are still
                    ' processed.
                    HandleError(ex, "frmMain.DeleteUndo")
                End Try
            End If

            ' Nested calls reset Maximum and Value for their subitems. This check keeps the
            ' increment within the bar's current range.
            If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then
                gStatusProgressbar.Value += 1
                gStatusProgressbar.Child.Owner.Refresh()
            End If
        Next

        gStatusProgressbar.Visible = False
        Return i

    End Function

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    ''' <summary>
    ''' Escape sets the global, form and list cancel flags for work in progress. Delete runs the
    ''' delete menu only for a plain folder list, not for a category or an FTP listing.
    ''' </summary>
    Private Sub frmMain_KeyDown(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Select Case e.KeyCode
            Case Keys.Escape
                gBLNEsc = True
                _blnESC = True
                Listview.Cancel = True
                e.Handled = True

            Case Keys.Delete
                If Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing Then
                    mnuDelete_Click(sender, e)
                End If

            Case Else
        End Select

    End Sub

#Region "Define Controls"

#End Region


End Class
