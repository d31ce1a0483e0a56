' Event handlers for the main form. They resize the selected pictures, select the checked items,
' open help, and pass copy, move and delete requests from the folder tree and the picture list to
' shared routines. They also scan images through TWAIN into the list, save the list's images, and
' load folders or file lists found by the search form. Most handlers read the current selection
' from Listview or clsTV, and the undo entries go through ClsGlobal.AddToUndo. InitFinal runs the
' startup order once, guarded by _Initialized. Option Compare Text makes every = comparison of
' strings here case-insensitive, including the file name and version checks.
Option Compare Text

Imports Microsoft
Imports LibBrabeTro
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports TWAIN
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

#Region "Listview and treeview"

    ' this procedure resizes the selected pictures
    Private Sub mnuResize_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuResize.Click
        Dim lvItem As ListViewItem
        Dim ColLVItems As New clsCol.clsColLVItems
        Dim path As String

        ' When the folder tree holds the selection, the selected node is resized as a single item;
        ' otherwise the list's selected items are used with the list's current folder.
        If Not _tvIsSelected Then
            ' In virtual mode the selection is read from the control's own ColSelected collection
            ' instead of SelectedItems.
            If Listview.VirtualMode Then
                For Each lvItem In Listview.ColSelected
                    ColLVItems.Add(lvItem)
                Next
            Else
                For Each lvItem In Listview.SelectedItems()
                    ColLVItems.Add(lvItem)
                Next
            End If
            path = Listview.path
        Else
            ' The node's Name holds the full path, so the item's text becomes the last path
            ' segment while its Name keeps the full path.
            ColLVItems.Add(New ListViewItem(System.IO.Path.GetFileName(clsTV.SelectedNode.Name)))
            ColLVItems.Item(0).Name = clsTV.SelectedNode.Name
            path = System.IO.Path.GetDirectoryName(clsTV.SelectedNode.Name)
            ' GetDirectoryName returns Nothing for a root such as "C:\", and Nothing = "" is True
            ' in VB, so a root node uses its own name as the folder: "C:\" gives path "C:\".
            If path = "" Then path = clsTV.SelectedNode.Name
        End If
        ' With nothing selected the resize dialog is not opened.
        If ColLVItems.Count > 0 Then
            ' Both trees stay disabled while ResizeImages runs, so the selected folder cannot
            ' change underneath it; they are enabled again once it returns.
            clsTVData.Enabled = False
            clsTV.Enabled = False
            frmResizePictures.ResizeImages(ColLVItems, path)
            clsTVData.Enabled = True
            clsTV.Enabled = True
        End If
    End Sub

    ' this menu-item selects all checked items
    Private Sub mnuSelectChecked_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectChecked.Click
        If Listview.VirtualMode Then
            ' In virtual mode the checked entries are wrapper objects, and the list item itself is
            ' in their lvItem field.
            For Each lvItem As clsCol.CheckedItem In Listview.ColChecked
                lvItem.lvItem.Selected = True
            Next
        Else
            For Each lvItem As ListViewItem In Listview.CheckedItems
                lvItem.Selected = True
            Next
        End If
    End Sub

    ' help menu-items
    Private Sub ContentsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The three help handlers open the same help namespace at the contents, index and search
        ' views respectively.
        System.Windows.Forms.Help.ShowHelp(Me, Help.HelpNamespace, HelpNavigator.TableOfContents)
    End Sub

    Private Sub IndexToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        System.Windows.Forms.Help.ShowHelp(Me, Help.HelpNamespace, HelpNavigator.Index)
    End Sub

    Private Sub SearchToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        System.Windows.Forms.Help.ShowHelp(Me, Help.HelpNamespace, HelpNavigator.Find)
    End Sub

    ' Event handlers

    Private Sub clsTV_CopyOrMoveFiles(ByVal Sender As Object, ByRef e As clsFolderTreeview.ClsFolderTreeview.CopyOrMoveFilesEventArgs) Handles clsTV.CopyOrMoveFiles
        ' Copy and move requests from the tree and from the list both go to the same
        ' CopyOrMoveFiles routine with the same arguments taken from their event data.
        CopyOrMoveFiles(e.fdl, False, e.Path, e.CopySuccessful, e.CopyOrMove)
    End Sub

    Private Sub Listview_CopyOrMoveFiles(ByVal Sender As Object, ByRef e As LibBrabeTro.CopyOrMoveFilesEventArgs) Handles Listview.CopyOrMoveFiles
        CopyOrMoveFiles(e.fdl, False, e.Path, e.CopySuccessful, e.CopyOrMove)
    End Sub

    ' deletes selected files/folders/
    Private Sub clsTV_DeleteFiles(ByVal Sender As Object, ByRef e As DeleteFilesEventArgs) Handles clsTV.DeleteFiles
        Dim Undo As clsUndo
        Dim FullName As String

        ' get undo
        If e.fdl.Length > 1 Then
            ' A group undo entry is created only when more than one path is deleted; each
            ' DeleteDirOrFile call can add subitems to it, while a single path is deleted with
            ' Nothing as its undo.
            Undo = ClsGlobal.AddToUndo("", "",
                                       ClsGlobal.GetLang("Delete", "Löschen", "general"),
                                       clsUndo.EnumActionType.Delete,
                                       Listview.SelLVItem,
                                       Listview.SelImagePath,
                                       Nothing, True, Nothing, "")
        Else
            Undo = Nothing
        End If
        ' delete the files
        For Each FullName In e.fdl
            DeleteDirOrFile(FullName, Undo)
        Next
        ' add to undo
        If Undo IsNot Nothing AndAlso Undo.Subitems.Count > 0 Then
            ClsGlobal.AddToUndo(Undo, Nothing)
        End If

        ' Success is reported to the tree regardless of how the individual deletions went.
        e.DeleteSuccessful = True

    End Sub
#End Region

#Region "Scanner"

    ' this menu-item selects a twain-source
    Private Sub mnuTwainSelectSource_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTwainSelectSource.Click
        ' Opens the TWAIN dialog for choosing the scanner source.
        Tw.SelectSource()
    End Sub
    ' this Sub runs the TwainAcquire synchronouly
    Private Sub TWAcquireAsync()
        ' Tw.Acquire runs on a thread-pool thread through BeginInvoke while this loop keeps the UI
        ' thread pumping messages with DoEvents until the call completes.
        Dim iar As IAsyncResult
        Dim TWAcquireDelegateInst As TWAcquireDelegate
        Dim d As Double = DateAndTime.Timer
        TWAcquireDelegateInst = New TWAcquireDelegate(AddressOf TWAcquire)
        iar = TWAcquireDelegateInst.BeginInvoke(Nothing, Nothing)
        Do Until iar.IsCompleted
            ' Sleep(0) gives up the rest of the time slice so the polling loop does not hold the
            ' processor between DoEvents calls.
            Threading.Thread.Sleep(0)
            My.Application.DoEvents()
            ' DateAndTime.Timer counts seconds since midnight. With d = 100, the question appears
            ' at Timer 161 (61 > 60). Answering No resets d to 161, so the next question comes
            ' after 221. Answering Yes only leaves the wait loop; the acquisition call itself is
            ' not stopped.
            If DateAndTime.Timer - d > 60 Then
                If MessageBox.Show(ClsGlobal.GetLang("TimoutScan", "Der Scanvorgang dauert ungetwöhnlich lange. Möchten sie abbrechen?", "general"),
                   "Timeout", MessageBoxButtons.YesNo, MessageBoxIcon.Stop, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then Exit Do
                d = DateAndTime.Timer
            End If
        Loop
    End Sub
    ' this Sub runs the TwainAcquire synchronouly
    Private Sub TWAcquire()
        Tw.Acquire()
    End Sub

    ' this menu-item starts the twain-acquire
    Private Sub mnuTwainAcquire_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTwainAcquire.Click
        ' Records in the shared status string which handler is running.
        ClsGlobal.gStatus = "frmMain.mnuTwainAcquire_Click Start"
        ' Here the acquisition is started directly on the UI thread rather than through
        ' TWAcquireAsync.
        TWAcquire()
    End Sub
    ' this Event fires when the twain-acquire has finished
    Private Sub Tw_EndingScan(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles Tw.EndingScan
        ' During shutdown the form is not brought back; otherwise it is restored after the scanner
        ' dialog and TWFinished is raised.
        If Not ClsGlobal.gShutdown Then
            Me.BringToFront()
            Me.Show()
            TWFinished = True
        End If
    End Sub

    ' this event fires when a new Image is scanned
    Private Sub Tw_ImgScanned(ByVal Sender As Object, ByVal e As TWAIN.TwainLib.Twain.ScanEventArgs) Handles Tw.ImgScanned
        Dim lvItem As ListViewItem
        ' The current folder and selection are captured before inserting, so the undo entry can
        ' refer to the state before the scan.
        Dim path As String = Listview.SelImagePath
        Dim SelectedItem As ListViewItem = Listview.SelLVItem
        Dim LVFTPProps As clsFTPWebDav.FTPProps

        ' A list showing a local folder inserts the image directly; an FTP-backed list first
        ' derives a free target file name from "New_ScannedImage.jpg" and sets it on the Clone
        ' result rather than on Listview.FTPProps itself.
        If Listview.FTPProps Is Nothing Then
            lvItem = Listview.InsertLVItem(e.img, False, True, True, Nothing, Nothing, Nothing, True)
        Else
            LVFTPProps = Listview.FTPProps.Clone
            LVFTPProps.File = Listview.GetInsertPathFTP(Listview.FTPProps, "New_ScannedImage.jpg", False, True)
            lvItem = Listview.InsertLVItem(e.img, LVFTPProps, False, True, True, Nothing, Nothing, Nothing, True)
        End If
        ' The undo entry is a Create action keyed by the new item's Name.
        ClsGlobal.AddToUndo(lvItem.Name, "", ClsGlobal.GetLang("Create", "Erstellen", "general"),
                            clsUndo.EnumActionType.Create, SelectedItem, path, Nothing, False, Nothing, "")
        lvItem.EnsureVisible()
        ' EnsureVisible may scroll the list, so the list's scroll-finished handling is invoked
        ' explicitly afterwards.
        Listview.OnScrollFinished(False)
        TWFinished = True
    End Sub
#End Region

#Region "Save and search"

    ' this method saves the lv-item under the current name
    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSave.Click
        Dim FileName As String

        If Listview.SelLVItem IsNot Nothing Then
            ' get the filename from sellvitem
            FileName = Listview.SelLVItem.Name
            ' The item's Tag is expected to be LVItemProps (DirectCast throws otherwise); an Img
            ' of Nothing means no edited image is held in memory, so the user is told nothing
            ' changed and nothing is written.
            If DirectCast(Listview.SelLVItem.Tag, LibBrabeTro.LVItemProps).Img Is Nothing Then
                MsgBox(ClsGlobal.GetLang("ImgAlreadySaved", "Das Bild wurde nicht geändert!", Me))
                Exit Sub
            End If

            ' save the item under the name
            Listview.SaveLVItem(Listview.SelLVItem, False, False, Listview.SelLVItem.Index, FileName, False)
        End If
    End Sub
    ' this method saves the lv-item under a new name
    Private Sub mnuSaveAs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSaveAs.Click
        If Listview.SelLVItem IsNot Nothing Then
            ' save the item under a new name
            Listview.SaveLVItem(Listview.SelLVItem, True, False, Listview.SelLVItem.Index, Listview.path, False)

        End If
    End Sub
    ' this method saves all lv-items under their name
    Private Sub mnuSaveAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSaveAll.Click
        ' Nothing is saved unless prompting is enabled and the list reports unsaved images; with
        ' prompting switched off this menu does nothing.
        If ClsGlobal.PromptToSaveChanges AndAlso Listview.HasUnsavedImages Then
            If MessageBox.Show(ClsGlobal.GetLang("SaveAllChanges", "Möchten sie alle Änderungen abspeichern?", Me),
                "Save Changes", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                ' prompt the user to save changes
                SaveChanges(True, False, Listview.SelLVItemIndex, "", False, False)
            End If
        End If
    End Sub

    Private Sub Listview_FileSaved(ByVal sender As Object, ByVal e As PictureListView.ucPictureListview.LVItemLoadSavedEventArgs) Handles Listview.FileSaved
        ' The viewer reloads its picture only when the saved file is the one it shows; thanks to
        ' Option Compare Text "C:\A.JPG" matches "c:\a.jpg".
        If e.FileName = _frmViewer.UcpB.path Then _frmViewer.GetImage(_frmViewer.UcpB.path, Nothing, Nothing)
    End Sub
#End Region

    Private Sub mnuSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSearch.Click
        ' The search form is created on first use and then reused by both search menus; since its
        ' events are wired with Handles, assigning the field connects FolderSelected and LoadFiles
        ' to the handlers below.
        If _frmSR Is Nothing Then
            _frmSR = New LibBrabeTro.frmSRFiles(My.Application)
        End If
        _frmSR.Search(Listview.path)
    End Sub

    Private Sub mnuSearchReplace_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If _frmSR Is Nothing Then
            _frmSR = New LibBrabeTro.frmSRFiles(My.Application)
        End If
        _frmSR.Search_Replace(Listview.path)
    End Sub

    Private Sub _frmSR_FolderSelected(ByVal Sender As Object, ByVal e As frmSRFiles.FolderSelectedEventArgs) Handles _frmSR.FolderSelected
        ' Only an existing folder is loaded, after which the main form is brought forward.
        If ClsGlobal.DirectoryExists(e.Folder) Then
            LoadListView(e.Folder)
            Me.Show()
            Me.BringToFront()
        End If
    End Sub

    Private Sub _frmSR_LoadFiles(ByVal sender As Object, ByVal e As frmSRFiles.LoadFilesEventArgs) Handles _frmSR.LoadFiles
        ' An empty result list leaves the current list contents untouched.
        If e.FileList.Count > 0 Then
            Listview.LoadListView(e.FileList)
            Me.Show()
            Me.BringToFront()
        End If
    End Sub

    Private Sub Listview_FileLoaded(ByVal sender As Object, ByVal e As PictureListView.ucPictureListview.LVItemLoadSavedEventArgs) Handles Listview.FileLoaded
        ' When a loaded file's folder is not a node key in the tree, a watcher is added for that
        ' folder instead.
        If Not clsTV.Nodes.ContainsKey(System.IO.Path.GetDirectoryName(e.FileName)) Then
            clsTV.AddWatcher(System.IO.Path.GetDirectoryName(e.FileName))
        End If
    End Sub

    Private Sub clsTV_DropImage(ByVal Sender As Object, ByRef e As clsFolderTreeview.ClsFolderTreeview.ImgDroppedEventArgs) Handles clsTV.DropImage
        ' Null or zero-sized images are rejected, and InsertSuccessful stays unset so the tree
        ' knows the drop failed.
        If e.img IsNot Nothing AndAlso e.img.Width > 0 AndAlso e.img.Height > 0 Then
            ' The target name is derived by GetInsertPath from "DropImage.jpg" inside the folder
            ' the image was dropped on.
            Listview.InsertLVItem(e.img, False, True, True, Nothing, Nothing, Listview.GetInsertPath(e.Path, "DropImage.jpg", False, True), False)
            e.InsertSuccessful = True
        End If
    End Sub

    Private Sub mnuNumber_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuNumber.Click
        Const _Start As String = "1"
        Dim answer As String
        ' Xor True flips the checked state; the list's numbering follows it before the start
        ' number is asked for.
        mnuNumber.Checked = mnuNumber.Checked Xor True
        Listview.Number = mnuNumber.Checked
        If mnuNumber.Checked Then
            answer = InputBox(ClsGlobal.GetLang("EnterStartNumber", "Bitte geben sie den Anfang für die Nummerierung ein!", Me),
                              "NumberCount", _Start)
            ' InputBox returns an empty string when cancelled, so cancelling switches numbering
            ' off again; an answer that is not numeric switches it off as well.
            If Not String.IsNullOrEmpty(answer) AndAlso IsNumeric(answer) Then
                ' IsNumeric accepts decimals, and CInt rounds to even: "2.5" starts numbering at
                ' 2, "5" at 5.
                Listview.NumberCount = CInt(answer)
            Else
                mnuNumber.Checked = False
                Listview.Number = False
            End If
        End If
    End Sub

    ' this sub shows the version-info and asks the user to register some components
    Private Sub ShowInfo()
        Dim result As DialogResult

        ' don't show the info when debugging and -sl is not found in the commandline
        If Debugger.IsAttached AndAlso Not My.Application.CommandLineArgs.Contains("-sl") Then Exit Sub

        ' only show the info when the last saved version differs from the current version
        If ClsGlobal.GetSetting("PhotoPrinter", "Settings", "LastVersion", "", "") <> ClsGlobal.AppVersion Then
            ' The dialog is shown with language selection enabled and its own language
            ' initialisation suppressed, and both flags are restored after it closes.
            frmInfo.blnCallInitLang = False
            frmInfo.Initlang("")
            frmLanguage.Initlang("")
            frmInfo.blnShowLanguage = True
            frmInfo.ShowDialog()
            frmInfo.blnCallInitLang = True
            frmInfo.blnShowLanguage = False

            ' register/change the shell-extension
            If CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RegShellExt", "False", "")) AndAlso Not CBool(frmInfo.chkShellExt.Tag) Then
                mnuRegisterShellExtension_Click(Nothing, Nothing)
            End If

            ' register/change autoplay
            If CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RegAutoPlay", "False", "")) AndAlso Not CBool(frmInfo.chkAutoPlay.Tag) Then
                mnuAddAutoPlayHandler_Click(Nothing, Nothing)
            End If

            ' register Send To
            If CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RegSendTo", "False", "")) AndAlso Not CBool(frmInfo.chkSendTo.Tag) Then
                RegisterSendTO(False)
            End If

            ' create a desktop link
            If CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RegDesktopLink", "False", "")) AndAlso Not CBool(frmInfo.ChkAddLink.Tag) Then
                clsCreateDesktopLink.CreateDesktopLink()
            End If

            ' set wia as authorization
            CheckForWIAAut()

            ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "LastVersion", ClsGlobal.AppVersion)
        End If

        ' prompt for update to 64Bit (if currently 32 Bit is installed)
        If clsApi.Is64Bit() OrElse (System.Environment.OSVersion.Platform <> PlatformID.Win32NT AndAlso System.Environment.OSVersion.Platform <> PlatformID.Win32S AndAlso System.Environment.OSVersion.Platform <> PlatformID.Win32Windows) Then
            If My.Application.Info.DirectoryPath.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)) <> -1 Then
                If Not CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "Update64", CStr(False), "")) Then
                    result = MessageBox.Show(ClsGlobal.GetLang("OSPlatform32In64", "Dies is die 32 Bit Version von Photoprinter!" & vbCrLf &
                                "Ich empfehle Ihnen, die 64 Bit Version zu installieren." & vbCrLf &
                                 "Möchten Sie die 64 Bit Version installieren?", Me),
                                "Wrong OS", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                    If result = DialogResult.Yes Then
                        Try
                            Process.Start("http://downloads.example/Publish64_02/BrabeTro64.application")
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                        ' Update64 is stored only after a Yes, so declining the prompt brings it
                        ' back on the next start.
                        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "Update64", CStr(True))
                    End If
                End If
            End If
        End If

    End Sub

    ' this method initializes the commandline and the treeview/listview for files
    Private Sub InitFinal()
        Dim n As Long = Now.Ticks
        Dim inUpdate As Boolean = False
        ' The _Initialized guard makes the startup sequence run once even though it is triggered
        ' on activation.
        If _Initialized Then Exit Sub
        Try
            ClsGlobal.gStatus = "frmMain.InitFinal Initializing on Activate"
            If ClsGlobal.gShutdown Then Exit Sub
            Me.Show()
            Me.BringToFront()
            ' Redrawing is suspended while InitData and the command line fill the list; inUpdate
            ' records this so the Catch block can balance BeginUpdate with EndUpdate.
            Listview.BeginUpdate()
            inUpdate = True
            ' Debug.Print is compiled only into debug builds, so these timings cost nothing in
            ' release.
            Debug.Print("InitListview: " & New TimeSpan(Now.Ticks - n).TotalSeconds.ToString)
            n = Now.Ticks
            InitData(Nothing)
            Debug.Print("Init Data: " & New TimeSpan(Now.Ticks - n).TotalSeconds.ToString)
            n = Now.Ticks
            EvaluateCommandLine(My.Application.CommandLineArgs)
            Debug.Print("Evaluate Commandline" & New TimeSpan(Now.Ticks - n).TotalSeconds.ToString)
            n = Now.Ticks
            _Initialized = True

            If ClsGlobal.gShutdown Then Exit Sub
            Listview.EndUpdate()
            inUpdate = False
            ' Columns are sized after EndUpdate so their widths come from the loaded content.
            Listview.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
            ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("LoadFinished", "Laden des StartFormulars beendet", "general"))
            enableMenus()
            InitFav()
            InitFav(Nothing)
            Debug.Print("InitFinalLast" & New TimeSpan(Now.Ticks - n).TotalSeconds.ToString)
        Catch ex As Exception
            If inUpdate Then Listview.EndUpdate()
            ' Errors raised during shutdown are not reported.
            If Not ClsGlobal.gShutdown Then clsErrorHandling.HandleError(ex, "frmMain.InitFinal")
        End Try

    End Sub

End Class
