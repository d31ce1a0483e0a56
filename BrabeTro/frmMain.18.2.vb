' Drives the main window's startup from its command-line arguments, and its shutdown.
' EvaluateCommandLine turns the arguments into a start folder, a list of files or an import
' source, then loads the folder tree, fills the picture list and gives focus to one of the two
' trees. On closing, the user must confirm, pending saves run, and DeleteUndo is called once to
' count and once to delete the backups held by the undo and redo lists. Option Compare Text makes
' the string comparisons below case-insensitive, including the trailing-separator check.
Option Compare Text
Imports LibBrabeTro
Imports clsPPData
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.IO

Imports System.Windows.Forms.ToolStripStatusLabel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports PictureListView
Imports clsFolderTreeview
Imports System.Diagnostics.EventLog
Imports prjPPData
Imports prjFTP

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' The arguments are read in one pass. An existing file is queued for the list and becomes the
    ''' selection, an existing folder becomes the tree's start folder, and after -i or -connect a
    ''' plain argument is an import folder. For example, "-connect X E:" stores X in tmp for the
    ''' later WIA transfer and imports from "E:\". "-u" runs the removal handlers and then stops the
    ''' process with End, so the quit prompt and FormClosed saving never run.
    ''' </summary>
    Friend Sub EvaluateCommandLine(ByRef CommandLineArgs As Collections.ObjectModel.ReadOnlyCollection(Of String))
        ' Static builds the regex once for the procedure and reuses it on every later call.
        Static rxArg As New Regex("^-\w+$")
        Dim tmp As String
        Dim tmpCurDir As String
        Dim tmpSelPath As String
        Dim blnDoImport As Boolean
        Dim blnDoConnect As Boolean
        Dim blnAddedFile As Boolean
        Dim blnDoLoadTree As Boolean
        Dim blnLoadedFromLastPic As Boolean
        Dim timeStart As Long = Now.Ticks
        Dim tSpan As New TimeSpan

        Try
            tmpCurDir = ""
            tmp = ""
            ' The picture shown last is the default selection; the tree later opens at its folder
            ' unless an argument or a preset start folder replaces it.
            tmpSelPath = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "LastPic", "", "")

            Dim colFiles As New StringCollection()

            ' A start folder already set on the tree takes priority over the remembered picture.
            If Not String.IsNullOrEmpty(clsTV.InitialDir) Then tmpSelPath = ""

            ClsGlobal.gStatus = "frmMain.Evaluate CommandLine Commandline: " & Command()

            ClsGlobal.gStatus = "frmMain.Evaluate CommandLine Parsing Commandline"
            For Each Arg As String In CommandLineArgs
                Try
                    ' The -connect flag consumes exactly the next argument, even one that looks
                    ' like an option.
                    If blnDoConnect Then
                        tmp = Arg
                        blnDoConnect = False
                    Else
                        ' The pattern is anchored, so only an argument made of a hyphen
                        ' followed by word characters goes to the option branch and is
                        ' ignored unless it equals one of the options.
                        If rxArg.IsMatch(Arg) = False Then
                            If blnDoImport Then
                                ' Import folders get a trailing separator. An empty argument
                                ' would throw here, and the Catch below then skips only this
                                ' argument.
                                If Arg.Substring(Arg.Length - 1) <> IO.Path.DirectorySeparatorChar Then
                                    Arg &= IO.Path.DirectorySeparatorChar
                                End If
                                ' Clearing the selection makes the tree open at the import folder.
                                ' tmpCurDir keeps that folder for the DCIM check after the tree
                                ' loads; for example, "E:" becomes "E:\" and "E:\DCIM" is probed.
                                tmpSelPath = ""
                                clsTV.InitialDir = Arg
                                tmpCurDir = Arg
                                ClsGlobal.gStatus = "frmMain.Evaluate CommandLine ImportDir " & Arg
                            Else
                                ' With "a.jpg b.jpg" both files are queued and tmpSelPath ends as
                                ' b.jpg. A file that comes after a folder still wins, because
                                ' tmpSelPath later overrides InitialDir. An argument that is
                                ' neither a file nor a folder is dropped without a message.
                                If File.Exists(Arg) Then
                                    tmpSelPath = Arg
                                    blnLoadedFromLastPic = True
                                    colFiles.Add(tmpSelPath)
                                ElseIf ClsGlobal.DirectoryExists(Arg) Then
                                    clsTV.InitialDir = Arg
                                    tmpSelPath = ""
                                End If
                            End If
                        Else
                            If Arg.ToLower = "-i" OrElse Arg.ToLower = "-connect" Then
                                ClsGlobal.gStatus = "frmMain.Evaluate CommandLineImport!"
                                blnDoImport = True
                                If Arg.ToLower = "-connect" Then blnDoConnect = True
                            ElseIf Arg.ToLower = "-u" Then
                                ClsGlobal.gStatus = "frmMain.Evaluate CommandLine Uninstall"
                                mnuRemoveAutoPlayHandler_Click(Nothing, Nothing)
                                mnuRemoveWIAHandler_Click(Nothing, Nothing)
                                mnuRemoveShellExtension_Click(Nothing, Nothing)
                                UnRegisterSendTO()
                                End
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A failure is only recorded in the status text, and the loop continues with
                    ' the next argument.
                    ClsGlobal.gStatus = "frmMain.Evaluate CommandLine Argument skipped: " & Arg & " " & ex.Message
                End Try
            Next

            tSpan = New TimeSpan(Now.Ticks - timeStart)
            Debug.Print("PARSE COMMANDLINE: " & tSpan.TotalSeconds)

            timeStart = Now.Ticks
            ' The flag stays on only while the tree and list load below, and is switched off again
            ' once the list is filled.
            Listview.LoadSystemHiddenTemporary = True
            ClsGlobal.gStatus = "frmMain.Evaluate CommandLine Load Tree"
            ' The setting records whether the data tree had focus last time. It decides event
            ' suppression during LoadTree and which tree gets focus at the end.
            _blnDataTreeviewSelected = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "blnDataTreeviewSelected", CStr(False), ""))

            If Not String.IsNullOrEmpty(tmpSelPath) Then
                ' A relative tmpSelPath is turned into a full path before the Uri is built.
                Dim Uri As System.Uri = Nothing
                If Not System.Uri.TryCreate(tmpSelPath, UriKind.Absolute, Uri) Then
                    tmpSelPath = Path.GetFullPath(tmpSelPath)
                    Uri = New System.Uri(tmpSelPath)
                End If
                If Uri.Scheme = Uri.UriSchemeFile Then
                    clsTV.InitialDir = Path.GetDirectoryName(tmpSelPath)
                    If clsTV.InitialDir Is Nothing Then
                        clsTV.InitialDir = tmpSelPath
                    End If
                ElseIf Uri.Scheme = Uri.UriSchemeFtp Then
                    ' Empty credentials are passed because the props are only used to work out the
                    ' directory part of the address.
                    Dim uriFtpProps As New clsFTPWebDav.FTPProps(Uri, "", "", Nothing, False, False, Nothing)
                    clsTV.InitialDir = uriFtpProps.GetDirectory
                End If
            End If

            Try
                ' Tree events are suppressed only on the first run when neither the data tree was
                ' focused last time nor a file was given. The Finally block restores the flag
                ' under the same test, even if LoadTree throws.
                If _Initialized = False AndAlso _blnDataTreeviewSelected = False AndAlso blnLoadedFromLastPic = False Then
                    clsTV.blnDontRaiseEvent = True
                End If

                ' A tree that already has nodes is reloaded at InitialDir; an empty one gets its
                ' first full load.
                If clsTV.Nodes.Count > 0 Then
                    clsTV.LoadTree(clsTV.InitialDir)
                Else
                    clsTV.LoadTree()
                End If
            Finally
                If _Initialized = False AndAlso _blnDataTreeviewSelected = False AndAlso blnLoadedFromLastPic = False Then
                    clsTV.blnDontRaiseEvent = False
                End If
            End Try
            ClsGlobal.DoEvents(0)

            tSpan = New TimeSpan(Now.Ticks - timeStart)
            Debug.Print("LoadTree " & tSpan.TotalSeconds)

            timeStart = Now.Ticks
            ClsGlobal.gStatus = "frmMain.Evaluate CommandLine Load Listview"
            ' There are three cases. With no files and no import, only the selection is set. With
            ' an import, a camera DCIM folder, a WIA transfer or a plain folder load is used. With
            ' files given, the list is built from them. When -i is combined with file arguments,
            ' the import path wins and the queued files are not loaded.
            If colFiles.Count < 1 OrElse blnDoImport = True Then
                If Not blnDoImport Then
                    Try
                        ' The flag is held only around the assignment and is reset in Finally,
                        ' even if the setter throws.
                        _blnDontLoadLV = True
                        If Not String.IsNullOrEmpty(tmpSelPath) Then Listview.SelImagePath = tmpSelPath
                    Finally
                        _blnDontLoadLV = False
                    End Try
                Else
                    Dim lvPath As String = Listview.path
                    ' Both spellings are probed, but the import is always called with the "DCIM"
                    ' spelling.
                    Dim dcimpath As String = IO.Path.Combine(tmpCurDir, "DCIM")
                    Dim dcimpath2 As String = IO.Path.Combine(tmpCurDir, "dcim")
                    If ClsGlobal.DirectoryExists(dcimpath) OrElse ClsGlobal.DirectoryExists(dcimpath2) Then
                        ClsGlobal.gStatus = "frmMain.Evaluate CommandLine Call frmImport"
                        frmImport.ImportPicturesFromCamera(dcimpath, lvPath, Me)
                        ClsGlobal.DoEvents(100000)
                        LoadListView(lvPath)
                    ElseIf Not String.IsNullOrEmpty(tmp) AndAlso mnuWIAScan.Enabled = True Then
                        clsWIA.TransferImages(tmp, lvPath, False)
                        If Not String.IsNullOrEmpty(lvPath) Then LoadListView(lvPath)
                        blnDoLoadTree = True
                    Else
                        LoadListView(tmpCurDir)
                    End If
                End If
            Else
                ClsGlobal.gStatus = "frmMain.Evaluate CommandLineLoad colFiles"
                Listview.LoadListView(colFiles)
                blnAddedFile = True
            End If
            Listview.LoadSystemHiddenTemporary = False

            tSpan = New TimeSpan(Now.Ticks - timeStart)
            Debug.Print("Load Listview: " & tSpan.TotalSeconds)

            timeStart = Now.Ticks
            ' When files were loaded, list reloading is held off while focus moves between the
            ' trees, and released again at the end.
            If blnAddedFile Then _blnDontLoadLV = True
            ' The data tree regains focus only when it had focus last time and no file argument
            ' was given. Before that, the code waits until clsGrafics.IsDrawing reaches zero.
            If _blnDataTreeviewSelected AndAlso blnLoadedFromLastPic = False AndAlso blnAddedFile = False Then
                Do While clsGrafics.IsDrawing > 0
                    ClsGlobal.DoEvents(0)
                Loop
                clsTVData.blnFirstFocus = True
                clsTVData.Select()
                ClsGlobal.SelectedContextMenu = clsTVData.CMnuPPData
            Else
                ' Otherwise the file tree receives focus and its context menu. On a first run
                ' without files, the data tree is selected first, so the file tree's Select is a
                ' real focus change.
                If _Initialized = False AndAlso blnAddedFile = False Then clsTVData.Select()
                If blnAddedFile = False Then clsTV.blnFirstFocus = True
                If blnAddedFile = True Then clsTV.blnLostFocus = False
                clsTV.Select()
                ClsGlobal.SelectedContextMenu = cmnuB
            End If
            _blnDontLoadLV = False

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "frmMain.Evaluate CommandLine")
        End Try
    End Sub

    ''' <summary>
    ''' This runs only after FormClosing was not cancelled. Language settings are written only if
    ''' they were loaded.
    ''' </summary>
    Private Sub frmMain_FormClosed( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If Not ClsGlobal.LangSettings Is Nothing Then
            ClsGlobal.LangSettings.Save(ClsGlobal.LangSettingsPath)
        End If
        SaveSettings()
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' console is never filled, so the logged text always ends with an empty Console entry.
        Dim console As String
        console = ""

        ClsGlobal.gStatus = "frmMain.FormClosing Start"
        ClsGlobal.gStatus = "frmMain.FormClosing" & vbNewLine & _
            "StatusCache: " & ClsGlobal.gStatusCache & vbNewLine & _
            "Console: " & console
        ClsGlobal.gLog.WriteEntry("frmMain_FormClosing" & vbNewLine & _
            "StatusCache: " & ClsGlobal.gStatusCache & vbNewLine & _
            "Console: " & console)

        Dim tmpval1 As String = "DoYouReallyWantToQuit"
        Dim tmpval2 As String = "Möchten sie wirklich das Programm beenden?"
        ' GetLang looks up the key and falls back to the German text. Answering No sets e.Cancel,
        ' which keeps the window open and skips all cleanup.
        If System.Windows.Forms.MessageBox.Show(LibBrabeTro.ClsGlobal.GetLang(tmpval1, tmpval2, Me), "Quit", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
            ' The shutdown flag is raised before the save, so code that checks it can react while
            ' saving.
            ClsGlobal.gShutdown = True
            ClsGlobal.DoEvents(10000000)

            mnuSaveAll_Click(sender, e)

            Dim r As Integer
            ' The first two DeleteUndo calls only count backups that still exist, and the pending
            ' bak files are added to that count. For example, two existing undo backups and one
            ' bak file give r = 3 and the delete pass runs. If r is 0, nothing is deleted,
            ' including the home temp folder.
            If ClsGlobal.Undo.Count > 0 OrElse ClsGlobal.Redo.Count > 0 OrElse ClsGlobal.colBakFiles.Count > 0 Then
                r = DeleteUndo(ClsGlobal.Undo, True)
                r = r + DeleteUndo(ClsGlobal.Redo, True)
                r = r + ClsGlobal.colBakFiles.Count
                If r > 0 Then
                    If Not ClsGlobal.Undo Is Nothing Then
                        DeleteUndo(ClsGlobal.Undo, False)
                    End If
                    If Not ClsGlobal.Redo Is Nothing Then
                        DeleteUndo(ClsGlobal.Redo, False)
                    End If
                    ClsGlobal.DeleteBakFiles()
                    ClsGlobal.DeleteHomeTmp()
                End If
            End If

        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Walks the undo tree recursively. Entries with subitems recurse, and leaf entries that are
    ''' not FTP uploads and whose BakPath matches RegExBak are handled as remote backups when
    ''' ftpPropsBak is set, else as local ones. In count mode it returns how many such backups
    ''' exist; in delete mode r is never increased and the result is 0. Each call, including
    ''' recursive ones, resets the progress bar to its own collection's count and hides it on
    ''' return.
    ''' </summary>
    Private Function DeleteUndo(ByRef colUndo As clsCol.clsColUndo, ByVal blnCountOnly As Boolean) As Integer
        Dim r As Integer

        ClsGlobal.gStatus = "frmMain.DeleteUndo Start"

        ClsGlobal.gStatusProgressbar.Value = 0
        ClsGlobal.gStatusProgressbar.Maximum = colUndo.Count
        ClsGlobal.gStatusProgressbar.Visible = True
        ClsGlobal.gStatusProgressbar.Child.Owner.Refresh()

        For Each u As clsUndo In colUndo
            If u.Subitems.Count > 0 Then
                r = r + DeleteUndo(u.Subitems, blnCountOnly)
            Else

                Try

                    If u.ActionType <> clsUndo.EnumActionType.FTPUpload AndAlso
                            Not u.ftpPropsBak Is Nothing AndAlso
                        ClsGlobal.RegExBak.IsMatch(u.BakPath) Then
                        Dim ftpinfo As clsFTPWebDav.ExtFileInfo
                        ftpinfo = clsFTPWebDav.FileExistsExt(u.ftpPropsBak, "")
                        ' Exit Try leaves the inner block, so a remote backup that no longer
                        ' exists is neither counted nor deleted, but progress still advances.
                        If ftpinfo Is Nothing Then
                            Exit Try
                        End If
                        If blnCountOnly Then
                            r = r + 1
                        Else
                            ' A remote file is deleted; any other type is removed recursively as a
                            ' directory.
                            If ftpinfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.File Then
                                clsFTPWebDav.DeleteFile(u.ftpPropsBak)
                            Else
                                clsFTPWebDav.RemoveDirectory(u.ftpPropsBak, True)
                            End If
                        End If

                    ElseIf u.ActionType <> clsUndo.EnumActionType.FTPUpload AndAlso
                    Not String.IsNullOrEmpty(u.BakPath) AndAlso
                    ClsGlobal.RegExBak.IsMatch(u.BakPath) Then

                        ' A local backup may be a folder, deleted with its contents, or a single
                        ' file. A path that is neither is skipped uncounted. A failed delete shows
                        ' a message box and the walk goes on.
                        If ClsGlobal.DirectoryExists(u.BakPath) = False Then
                            If File.Exists(u.BakPath) Then
                                If blnCountOnly Then
                                    r = r + 1
                                Else
                                    Try

                                        ClsGlobal.RaiseCloseAllOpenFiles(Me, u.BakPath)
                                        IO.File.Delete(u.BakPath)
                                    Catch ex As Exception
                                        MsgBox(ex.Message)
                                    End Try
                                End If
                            End If
                        Else
                            If blnCountOnly Then
                                r = r + 1
                            Else
                                Try
                                    ClsGlobal.RaiseCloseAllOpenFiles(Me, u.BakPath)
                                    IO.Directory.Delete(u.BakPath, True)
                                Catch ex As Exception
                                    MsgBox(ex.Message & vbNewLine & u.BakPath)
                                End Try

                            End If
                        End If
                    End If

                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, "frmMain.DeleteUndo")
                End Try

            End If
            ' The check keeps Value from passing Maximum, which a ProgressBar rejects with an
            ' exception.
            If ClsGlobal.gStatusProgressbar.Value < ClsGlobal.gStatusProgressbar.Maximum Then
                ClsGlobal.gStatusProgressbar.Value += 1
                ClsGlobal.gStatusProgressbar.Child.Owner.Refresh()
            End If
        Next
        ClsGlobal.gStatusProgressbar.Visible = False


        Return r
    End Function

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    ''' <summary>
    ''' Escape sets the global, form and list cancel flags together, so any running operation that
    ''' checks one of them can stop. The Delete key reaches the delete menu only when the list has
    ''' neither a category nor FTP properties set.
    ''' </summary>
    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                ClsGlobal.gBLNEsc = True
                _blnESC = True
                Listview.Cancel = True
                e.Handled = True

            Case Keys.Delete
                If Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing Then
                    mnuDelete_Click(sender, e)
                End If
        End Select
    End Sub

End Class
