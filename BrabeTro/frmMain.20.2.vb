' Handlers for the main form's menu and tree events. They cover creating or importing a photo
' database, adding or removing Explorer, AutoPlay and WIA camera handlers, switching database use,
' applying an application update, opening FTP folders and rotating the selected images by 180
' degrees. All of them act on the form's shared Listview, clsTVData, clsTV and DBPP together with
' global flags and status fields. Choices are stored with SaveSetting under
' "PhotoPrinter"/"Settings" so they last past a restart. Option Compare Text makes every "="
' string comparison here case-insensitive.
Option Compare Text
Imports LibBrabeTro.ClsGlobal
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' Copies the EmptyDB file to the chosen name, opens the copy as a dsPP bound to the tree and
    ''' list views, and hands it to InitData. Because File.Copy is called without overwrite, an
    ''' existing target file makes it throw. The error is then shown in a message box and the stored
    ''' DBPath stays unchanged.
    ''' </summary>
    Private Sub mnuNewDB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNewDB.Click
        Using dlgDB As New SaveFileDialog
            Dim newDBPP As clsPPData.dsPP
            With dlgDB
                .DefaultExt = "sqlite"
                ' A name that doesn't exist yet must be accepted here, but its folder has to
                ' exist.
                .CheckFileExists = False
                .CheckPathExists = True
                .Filter = LibBrabeTro.ClsGlobal.GetLang("OpenDatabaseFilter", "SQLITE-Dateien (*.sqlite)|*.sqlite", Me)
                If .ShowDialog = Windows.Forms.DialogResult.OK Then
                    Try
                        ' The copy must come before the dsPP constructor so that the new file
                        ' already exists when it is opened.
                        System.IO.File.Copy(EmptyDB, .FileName)
                        newDBPP = New clsPPData.dsPP(.FileName, clsTVData, Listview)
                        InitData(newDBPP)
                        ' This runs only after the copy and InitData succeed, so a failure never
                        ' points the next start at a broken file.
                        SaveSetting("PhotoPrinter", "Settings", "DBPath", .FileName)
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            End With
        End Using
    End Sub

    Public Delegate Sub UpdateUndoCallBack(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' A split tree raises SplitTreeAdded for the new tree, and the new tree is then given the same
    ''' five handlers as its parent. Because SplitTreeAdded is among them, trees split from split
    ''' trees are wired the same way at any depth. The GotFocus cast requires every split tree to be
    ''' a Control.
    ''' </summary>
    Private Sub clsTVData_SplitTreeAdded(ByVal sender As Object, ByVal e As clsPPData.clsPPDataTreeview.SplitTreeAddedEventArgs) Handles clsTVData.SplitTreeAdded
        AddHandler e.NewTree.LoadFolder, AddressOf clsTVData_LoadFolder
        AddHandler e.NewTree.ParentCategorySelected, AddressOf clsTVData_ParentCategorySelected
        AddHandler e.NewTree.SplitTreeAdded, AddressOf clsTVData_SplitTreeAdded
        AddHandler e.NewTree.SplitTreeRemoved, AddressOf clsTVData_SplitTreeRemoved
        AddHandler CType(e.NewTree, Control).GotFocus, AddressOf clsTVData_GotFocus
    End Sub
    ''' <summary>
    ''' Removes exactly the five handlers that clsTVData_SplitTreeAdded added, in the same form. A
    ''' handler left attached would keep the removed tree raising events into this form and would
    ''' keep it from being released. NewTree here is the tree being removed.
    ''' </summary>
    Private Sub clsTVData_SplitTreeRemoved(ByVal sender As Object, ByVal e As clsPPData.clsPPDataTreeview.SplitTreeAddedEventArgs) Handles clsTVData.SplitTreeRemoved
        RemoveHandler e.NewTree.LoadFolder, AddressOf clsTVData_LoadFolder
        RemoveHandler e.NewTree.ParentCategorySelected, AddressOf clsTVData_ParentCategorySelected
        RemoveHandler e.NewTree.SplitTreeAdded, AddressOf clsTVData_SplitTreeAdded
        RemoveHandler e.NewTree.SplitTreeRemoved, AddressOf clsTVData_SplitTreeRemoved
        RemoveHandler CType(e.NewTree, Control).GotFocus, AddressOf clsTVData_GotFocus
    End Sub

    ''' <summary>
    ''' Opens the selected file as a second dsPP and loads it with FilldsPPT(True).
    ''' DBPP.ImportDatabase then merges it into the open database, after which the tree and the
    ''' favorites are refreshed. The Using block disposes the imported dataset once the merge is
    ''' done. A null or empty path from SelectDatabase means nothing was chosen, and nothing
    ''' happens.
    ''' </summary>
    Private Sub mnuImportDatabase_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuImportDatabase.Click
        Try
            Dim DBFromPath As String = SelectDatabase("", False, False)
            If Not String.IsNullOrEmpty(DBFromPath) Then
                Using importDBPP As New clsPPData.dsPP(DBFromPath, clsTVData, Listview)
                    importDBPP.FilldsPPT(True)
                    DBPP.ImportDatabase(importDBPP)
                    clsTVData.cmnuRefresh_Click(Me, Nothing)
                    InitFav()
                End Using
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            ' Logging has its own empty Catch so that a failure while writing the log cannot
            ' escape the handler after the message has been shown.
            Try
                gLog.WriteException(ex, TraceEventType.Error, LibBrabeTro.clsErrorHandling.MakeErrText(ex, "", False))
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Adds an "OpenWithBrabeTro" context-menu entry for five image file classes, plus a folder
    ''' entry, all with a localized caption. The RegShellExt setting records that the entries are
    ''' present.
    ''' </summary>
    Friend Sub mnuRegisterShellExtension_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRegisterShellExtension.Click
        LibBrabeTro.FileShellExtension.Register("jpegfile", "OpenWithBrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnen", Me))
        LibBrabeTro.FileShellExtension.Register("giffile", "OpenWithBrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnen", Me))
        LibBrabeTro.FileShellExtension.Register("pngfile", "OpenWithBrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnen", Me))
        LibBrabeTro.FileShellExtension.Register("TIFImage.Document", "OpenWithBrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnen", Me))
        LibBrabeTro.FileShellExtension.Register("Paint.Picture", "OpenWithBrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnen", Me))
        LibBrabeTro.FileShellExtension.RegisterFolder("BrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnent", Me))
        SaveSetting("PhotoPrinter", "Settings", "RegShellExt", True)
    End Sub

    ''' <summary>
    ''' The class names and the verb must match those used in mnuRegisterShellExtension_Click, or
    ''' the entries added there stay behind.
    ''' </summary>
    Friend Sub mnuRemoveShellExtension_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRemoveShellExtension.Click
        LibBrabeTro.FileShellExtension.Unregister("jpegfile", "OpenWithBrabeTro")
        LibBrabeTro.FileShellExtension.Unregister("giffile", "OpenWithBrabeTro")
        LibBrabeTro.FileShellExtension.Unregister("pngfile", "OpenWithBrabeTro")
        LibBrabeTro.FileShellExtension.Unregister("TIFImage.Document", "OpenWithBrabeTro")
        LibBrabeTro.FileShellExtension.Unregister("Paint.Picture", "OpenWithBrabeTro")
        LibBrabeTro.FileShellExtension.UnregisterFolder("BrabeTro")
        SaveSetting("PhotoPrinter", "Settings", "RegShellExt", False)
    End Sub

    Private Sub mnuDataBase_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDataBase.CheckedChanged
        ' The _Initialized check keeps a Checked change made while the form starts up from saving
        ' the setting and asking for a restart.
        If _Initialized Then
            ' gNoDB is the inverse of the menu check and is saved at once. The message says it
            ' takes effect only after a restart.
            gNoDB = Not mnuDataBase.Checked
            SaveSetting("PhotoPrinter", "Settings", "gNoDB", gNoDB)
            MessageBox.Show(GetLang("PleaseRestartApp", "Bitte starten sie die Anwenung neu!", Me), "Restart", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub TEnableMenus_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TEnableMenus.Tick
        ' Stopping first makes the timer one-shot, so each Start leads to exactly one enableMenus
        ' call.
        TEnableMenus.Stop()
        enableMenus()
    End Sub

    Private Sub frmMain_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
    End Sub

    Private Sub clsTV_FTPFolderSelected(ByVal Sender As Object, ByVal e As prjFTP.clsFTPFolderTreeview.FTPFolderSelectedEventArgs) Handles clsTV.FTPFolderSelected
        ' _blnDontLoadLV is set while LoadFTPDir runs, so any FTPFolderSelected raised during the
        ' load is ignored instead of starting a nested load.
        If _blnDontLoadLV = False Then

            If Not String.IsNullOrEmpty(Listview.path) AndAlso LibBrabeTro.clsFTPWebDav.RemoveLastSlash(Listview.path) = LibBrabeTro.clsFTPWebDav.RemoveLastSlash(e.ftpProps.FullUri.ToString) AndAlso e.ftpProps.Credentials.UserName = Listview.FTPProps.Credentials.UserName Then
            Else
                Try
                    _blnDontLoadLV = True
                    Listview.LoadFTPDir(e.ftpProps, mnuShowSubfolders.Checked, 2)
                Finally
                    ' The flag is cleared in Finally because, if a failed load left it set, every
                    ' later FTP folder selection would be skipped.
                    _blnDontLoadLV = False
                End Try

                clsTV.InitialDir = e.ftpProps.FullUri.ToString
                Text = clsTV.InitialDir
                ' While _blnDontAddFolder is set, the folder is opened without being added to the
                ' folders list.
                If _blnDontAddFolder = False Then
                    gStatus = "frmMainclsTV_FTPFolderSelected addPathToFolders"
                    AddPathToFolders(e.ftpProps, Nothing)
                End If
            End If
        End If
    End Sub

    Private Sub mnuShowPicturesFTPWebDav_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuShowPicturesFTPWebDav.Click
        ' Picture drawing for FTP/WebDav items is switched off when this menu item is unchecked.
        Listview.blnDontDrawItemFTPWebDav = Not mnuShowPicturesFTPWebDav.Checked
    End Sub

    Private Sub clsTV_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles clsTV.BeforeSelect
        ' Nodes tagged with FTPProps skip clsTV_Enter. Every other node runs it before the
        ' selection changes.
        If TypeOf e.Node.Tag Is LibBrabeTro.clsFTPWebDav.FTPProps Then
        Else
            clsTV_Enter(sender, e)
        End If
    End Sub

    Private Sub mnuUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUpdate.Click
        ' gStatus is updated so that the last step reached is recorded.
        gStatus = "frmMain.mnuUpdate_Click Start"
        Using frm As New LibBrabeTro.frmProgress
            With frm
                .Text = GetLang("Updating", "Bitte warten!", Me)
                frm.Show()
                frm.BringToFront()
                LibBrabeTro.ClsGlobal.DoEvents(1000)
                ' checkForUpdate decides through gblnUpdateAvailable whether an update is applied.
                ' When gDebug is set, the update is attempted anyway.
                checkForUpdate()
                If gblnUpdateAvailable OrElse gDebug Then
                    Try
                        Dim d As New UpdateDelegate(AddressOf UpdateDel)
                        ' The update runs on a thread-pool thread through BeginInvoke while this
                        ' loop keeps pumping messages, so the progress form stays responsive.
                        ' EndInvoke returns UpdateDel's result.
                        Dim a As IAsyncResult = d.BeginInvoke(Nothing, Nothing)
                        Do While a.IsCompleted = False
                            gApplication.DoEvents()
                        Loop
                        Dim blnResult As Boolean = d.EndInvoke(a)
                        Try
                            ' The WIA camera registration is removed after each update attempt,
                            ' whether or not it succeeded. An error there is handled on its own
                            ' and does not stop the result message.
                            LibBrabeTro.clsWIA.UnRegisterWiaCamera()
                        Catch ex As Exception
                            LibBrabeTro.clsErrorHandling.HandleError(ex, "frmMain.mnuUpdate_Click")
                        End Try
                        If blnResult Then
                            MessageBox.Show(GetLang("UpdateSuccessfull", "Das Update war erfolgreich!" & vbNewLine & "Bitte starten Sie die Anwendung neu vom Startmenü aus (nicht vom Desktop)!", "general"), "Successful!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Else
                            MessageBox.Show(GetLang("UpdateNotSuccessfull", "Das Update ist fehlgeschlagen!", "general"), "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Catch ex As Exception
                        MsgBox("Error! " & ex.Message)
                    Finally
                        ' The flag is cleared whatever the outcome, so the next click depends on a
                        ' fresh checkForUpdate.
                        gblnUpdateAvailable = False
                    End Try
                Else
                    ' While gblnUpdateHTTP is set, the "no update found" box is not shown.
                    If Not gblnUpdateHTTP Then
                        MessageBox.Show(GetLang("NoUpdate", "Kein Update gefunden!", "general"), "not found!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
                frm.Hide()
            End With
        End Using
    End Sub
    Private Enum EnumUpdate
        Available
        NotAvailable
        [Error]
    End Enum
    Private Delegate Function UpdateAvailableDelegate() As EnumUpdate
    Private Delegate Function UpdateDelegate() As Boolean
    ''' <summary>
    ''' Runs on the background thread started by mnuUpdate_Click. My.Application.Deployment.Update
    ''' applies a ClickOnce update and throws when the application is not network-deployed. Every
    ''' exception is logged and turned into False, so the caller sees a result instead of an
    ''' exception.
    ''' </summary>
    Private Function UpdateDel() As Boolean
        Try
            My.Application.Deployment.Update()
            Return True
        Catch ex As Exception
            gLog.WriteException(ex, TraceEventType.Error, LibBrabeTro.clsErrorHandling.MakeErrText(ex, "", False))
            Return False
        End Try
    End Function
    Private Sub mnuRepeatSort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRepeatSort.Click
        Listview.Sort(Listview.LastSortColumn, True)
    End Sub
    Friend Sub mnuAddAutoPlayHandler_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAddAutoPlayHandler.Click
        ' Uses the running executable's path. Passing False as the third argument adds the
        ' handler, while mnuRemoveAutoPlayHandler_Click passes True to remove it.
        AutoPlayHandler("BrabeTro", IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe"), False, False)
    End Sub

    Friend Sub mnuRemoveAutoPlayHandler_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRemoveAutoPlayHandler.Click
        AutoPlayHandler("BrabeTro", IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe"), True, False)
    End Sub

    Private Sub mnuRemoveWIAHandler_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRemoveWIAHandler.Click
        Try
            LibBrabeTro.clsWIA.UnRegisterWiaCamera()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "mnuRemoveWIAHandler")
        End Try
    End Sub
    Private Sub WIADev_OnEvent(ByVal EventID As String, ByVal DeviceID As String, ByVal ItemID As String)
        ' Copies the device's images into the folder the list currently shows. EventID and ItemID
        ' are not used.
        LibBrabeTro.clsWIA.TransferImages(DeviceID, Listview.path, False)
    End Sub
    Private Sub mnuAddWIACameraImport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAddWIACameraImport.Click
        Try
            ' Removing the registration first means the command can be repeated. An exception in
            ' either step is shown, and the remaining step is skipped.
            LibBrabeTro.clsWIA.UnRegisterWiaCamera()
            LibBrabeTro.clsWIA.RegisterWiaCamera()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub mnuRemoveCameraHandler_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRemoveCameraHandler.Click
        ' OSVersion is parsed and its major number compared: "6.1.7601" and "10.0" pass and "5.1.2600"
        ' does not. Passing systems, and administrators, start the helper directly and show any
        ' start error.
        If New Version(My.Computer.Info.OSVersion).Major >= 6 OrElse My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then
            Try
                System.Diagnostics.Process.Start(IO.Path.Combine(My.Application.Info.DirectoryPath, "prjRemoveRegKeysKamera.exe"))
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Else
            ' Other users are asked whether to log on as an administrator. The logon dialog then
            ' repeats until the helper runs with the entered account and exits within 30 seconds,
            ' or until the dialog is cancelled.
            If MessageBox.Show(GetLang("LoginAsAdminWiaUnregister", "Zum Entfernen des Kamera-Handlers sind Administratorrechte erforderlich!" & vbNewLine & "Möchten Sie sich als Administrator anmelden?", "general"), "Admin required!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Using frm As New LibBrabeTro.frmLogon
                    Do
                        If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                            Dim mysecurestring As New Security.SecureString
                            ' The password is copied character by character into a SecureString,
                            ' because ProcessStartInfo.Password takes that type.
                            For Each c As Char In frm.txtPassword.Text.ToCharArray
                                mysecurestring.AppendChar(c)
                            Next
                            Dim prS As New ProcessStartInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "prjRemoveRegKeysKamera.exe"), "")
                            With prS
                                .Password = mysecurestring
                                .UserName = frm.txtUserName.Text
                                .Domain = ""
                                .CreateNoWindow = True
                                ' Starting a process under other credentials requires
                                ' UseShellExecute to be False.
                                .UseShellExecute = False
                            End With
                            Try
                                Using pr As Process = Process.Start(prS)
                                    ' When the helper has not exited after 30000 ms, the exception
                                    ' below is caught and shown, and the logon dialog appears
                                    ' again. A failed start, such as a wrong password, leads back
                                    ' to the dialog in the same way.
                                    If pr.WaitForExit(30000) Then
                                        Exit Do
                                    Else
                                        Throw New ApplicationException("RegisterApp failed!")
                                    End If
                                End Using
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        Else
                            Exit Do
                        End If
                    Loop
                End Using
            End If
        End If
    End Sub

    Private Sub ScanToolStripButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ScanToolStripButton.Click
        ' The toolbar scan button reuses the TWAIN acquire menu handler.
        Me.mnuTwainAcquire_Click(sender, e)
    End Sub

    Private Sub mnuRotate180_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotate180.Click
        gStatus = "frmMain.mnuRotateLeft_Click STart"
        Dim i As Integer
        Dim Undo As LibBrabeTro.clsUndo
        ' A shared undo group is created only when more than one item is selected. ColSelected is
        ' counted in virtual mode and SelectedItems otherwise. With one item, Undo stays Nothing
        ' and RotateFlipImage receives Nothing.
        If (Listview.VirtualMode AndAlso Listview.ColSelected.Count > 1) OrElse (Not Listview.VirtualMode AndAlso Listview.SelectedItems.Count > 1) Then
            Undo = AddToUndo("", "", GetLang("Rotate", "Drehen", "general"), LibBrabeTro.clsUndo.EnumActionType.Rotate, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")
        Else
            Undo = Nothing
        End If
        Dim lvi As ListViewItem
        If Listview.VirtualMode Then
            ' In virtual mode, entries of ColSelected that are no longer selected are skipped. The
            ' progress bar counts only rotated items against the ColSelected total, so with 5
            ' entries of which 3 are selected it stops at 3 of 5.
            For Each lvi In Listview.ColSelected
                If lvi.Selected Then
                    RotateFlipImage(lvi, RotateFlipType.Rotate180FlipNone, -1, Undo)
                    gStatusProgressbar.Visible = True
                    gStatusProgressbar.Maximum = Listview.ColSelected.Count
                    i += 1
                    gStatusProgressbar.Value = i
                End If
            Next
        Else
            ' In normal mode the bar advances for every selected item, so 4 selected items step it
            ' from 1 to 4 of 4.
            For Each lvi In Listview.SelectedItems
                gStatus = "frmMain.mnuRotateLeft_Click Rotate Item " & lvi.Index & " of " & Listview.SelectedItems.Count
                SetStatusLabel(GetLang("Rotate", "Drehe", Me) & " " & lvi.Name)
                If lvi.Selected Then
                    RotateFlipImage(lvi, RotateFlipType.Rotate180FlipNone, -1, Undo)
                End If
                gStatusProgressbar.Visible = True
                gStatusProgressbar.Maximum = Listview.SelectedItems.Count
                i += 1
                gStatusProgressbar.Value = i
            Next
        End If
        ' The group is committed to the undo list only if rotating added sub-items to it, so an
        ' empty group is never stored.
        If Not Undo Is Nothing AndAlso Undo.SubItems.Count > 0 Then
            AddToUndo(Undo, Nothing)
        End If
        gStatusProgressbar.Visible = False
    End Sub

    ''' <summary>
    ''' Keeps a favorite's ID together with its typed row from the dsPP dataset.
    ''' </summary>
    Private Class FavoritesProps
        Public FavID As Long
        Public FavRow As clsPPData.dsPP.FavoritesRow
        Public Sub New(ByVal FavID As Long, ByVal FavRow As clsPPData.dsPP.FavoritesRow)
            Me.FavID = FavID
            Me.FavRow = FavRow
        End Sub
    End Class

    ''' <summary>
    ''' Keeps a favorites folder's ID together with its typed row from the dsPP dataset.
    ''' </summary>
    Private Class FavFolderProps
        Public FavFolderID As Long
        Public FavFolderRow As clsPPData.dsPP.FavFolderRow
        Public Sub New(ByVal FavFolderID As Long, ByVal FavFolderRow As clsPPData.dsPP.FavFolderRow)
            Me.FavFolderID = FavFolderID
            Me.FavFolderRow = FavFolderRow
        End Sub
    End Class

    ''' <summary>
    ''' These delegate types match the signatures of callbacks that Control.Invoke can run on the UI
    ''' thread.
    ''' </summary>
    Public Delegate Sub CloseAllOpenFilesCallBack(ByVal Sender As Object, ByVal e As LibBrabeTro.ClsGlobal.FolderSelectedEventArgs)
    Public Delegate Sub SetTextCallback(ByVal text As String)
    Private Delegate Sub TWAcquireDelegate()

End Class
