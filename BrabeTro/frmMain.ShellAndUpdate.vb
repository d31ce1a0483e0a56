' Menu, toolbar and tree event handlers of the main form cover database import, Explorer
' context-menu and AutoPlay registration, WIA camera handling, deployment updates, 180-degree
' rotation of selected images and loading FTP/WebDav folders chosen in the tree. Most handlers
' hand off to shared helpers such as FileShellExtension, clsWIA, RotateFlipImage and AddToUndo,
' and store user choices through ClsGlobal.SaveSetting. The update runs on a thread-pool call
' while the UI thread keeps pumping messages. The form-wide flags _blnDontLoadLV and
' _blnDontAddFolder decide whether a tree selection reloads the list view and records the folder.
' Option Compare Text makes every = and <> string comparison here case-insensitive.
Option Compare Text

Imports System.Drawing.Imaging

Imports prjFTP.clsFTPFolderTreeview
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.MediaFiles
Imports clsFolderTreeview.ClsFolderTreeview
Imports System.Data.SQLite
Imports LibBrabeTro.clsFTPWebDav

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds a favorite's ID together with its typed dataset row, so both travel as one object.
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
    ''' Holds a favorite folder's ID together with its typed dataset row.
    ''' </summary>
    Private Class FavFolderProps
        Public FavFolderID As Long
        Public FavFolderRow As clsPPData.dsPP.FavFolderRow
        Public Sub New(ByVal FavFolderID As Long, ByVal FavFolderRow As clsPPData.dsPP.FavFolderRow)
            Me.FavFolderID = FavFolderID
            Me.FavFolderRow = FavFolderRow
        End Sub
    End Class

    Public Delegate Sub CloseAllOpenFilesCallBack(ByVal Sender As Object, ByVal e As ClsGlobal.FolderSelectedEventArgs)

    ''' <summary>
    ''' Result of an update check: available, not available, or the check failed.
    ''' </summary>
    Private Enum EnumUpdate As Integer
        Available = 0
        NotAvailable = 1
        [Error] = 2
    End Enum

    Public Delegate Sub SetTextCallback(ByVal text As String)
    Private Delegate Function UpdateAvailableDelegate() As EnumUpdate
    Public Delegate Sub UpdateUndoCallBack(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' An empty return from SelectDatabase means no file was chosen, so nothing happens. Otherwise
    ''' the chosen file is read into a separate dataset, merged into DBPP, and then the tree and
    ''' favorites are rebuilt so they show the imported rows. Using disposes the temporary dataset
    ''' even when the import throws.
    ''' </summary>
    Private Sub mnuImportDatabase_Click(sender As System.Object, e As System.EventArgs) Handles mnuImportDatabase.Click
        Try
            Dim strDB As String = SelectDatabase("", False, False)

            If Not String.IsNullOrEmpty(strDB) Then
                Using dsImport = New clsPPData.dsPP(strDB, Me.clsTVData, Me.Listview)
                    ' Fills the source dataset first so ImportDatabase receives loaded rows rather
                    ' than empty tables.
                    dsImport.FilldsPPT(True)
                    DBPP.ImportDatabase(dsImport)
                    clsTVData.cmnuRefresh_Click(Me, Nothing)
                    InitFav()
                End Using
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            ' Logging is wrapped separately so a failure while writing the log cannot escape the
            ' handler after the message has been shown.
            Try
                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Adds the same localized verb to five image file classes and to folders, then records in the
    ''' settings that the extension is registered.
    ''' </summary>
    Friend Sub mnuRegisterShellExtension_Click(sender As Object, e As EventArgs) Handles mnuRegisterShellExtension.Click
        FileShellExtension.Register("jpegfile", "OpenWithBrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnen", Me))
        FileShellExtension.Register("giffile", "OpenWithBrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnen", Me))
        FileShellExtension.Register("pngfile", "OpenWithBrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnen", Me))
        FileShellExtension.Register("TIFImage.Document", "OpenWithBrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnen", Me))
        FileShellExtension.Register("Paint.Picture", "OpenWithBrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnen", Me))
        FileShellExtension.RegisterFolder("BrabeTro", GetLang("OpenWithBrabeTro", "Mit BrabeTro öffnent", Me))
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RegShellExt", True)
    End Sub

    ''' <summary>
    ''' The class names and verb name must match the ones used in the register handler, or the
    ''' entries are not found.
    ''' </summary>
    Friend Sub mnuRemoveShellExtension_Click(sender As Object, e As EventArgs) Handles mnuRemoveShellExtension.Click
        FileShellExtension.Unregister("jpegfile", "OpenWithBrabeTro")
        FileShellExtension.Unregister("giffile", "OpenWithBrabeTro")
        FileShellExtension.Unregister("pngfile", "OpenWithBrabeTro")
        FileShellExtension.Unregister("TIFImage.Document", "OpenWithBrabeTro")
        FileShellExtension.Unregister("Paint.Picture", "OpenWithBrabeTro")

        FileShellExtension.UnregisterFolder("BrabeTro")
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RegShellExt", False)
    End Sub

    ''' <summary>
    ''' The _Initialized guard stops the save and prompt from running when Checked is set while the
    ''' form starts up. Checked means the database is used, so gNoDB holds the inverse; the change
    ''' only takes effect after a restart.
    ''' </summary>
    Private Sub mnuDataBase_CheckedChanged(sender As Object, e As EventArgs) Handles mnuDataBase.CheckedChanged
        If _Initialized Then
            gNoDB = Not mnuDataBase.Checked
            ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "gNoDB", gNoDB)
            MessageBox.Show(GetLang("PleaseRestartApp", "Bitte starten sie die Anwenung neu!", Me), "Restart", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Stopping first makes the timer one-shot, so enableMenus runs once per Start.
    ''' </summary>
    Private Sub TEnableMenus_Tick(sender As Object, e As EventArgs) Handles TEnableMenus.Tick
        TEnableMenus.Stop()
        enableMenus()
    End Sub

    Private Sub frmMain_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
    End Sub
    Private Sub clsTV_FTPFolderSelected(ByVal Sender As Object, e As prjFTP.clsFTPFolderTreeview.FTPFolderSelectedEventArgs) Handles clsTV.FTPFolderSelected
        If Not _blnDontLoadLV Then
            If String.IsNullOrEmpty(Listview.path) OrElse clsFTPWebDav.RemoveLastSlash(Listview.path) <> clsFTPWebDav.RemoveLastSlash(e.ftpProps.Credentials.UserName & "@" & e.ftpProps.FullUri.ToString()) Then
                Try
                    ' Set during the load so selection events raised while LoadFTPDir runs do not
                    ' start a nested load; Finally clears it even if the load throws.
                    _blnDontLoadLV = True
                    Listview.LoadFTPDir(e.ftpProps, mnuShowSubfolders.Checked, mnuVirtual.Checked)
                Finally
                    _blnDontLoadLV = False
                End Try
                ' InitialDir stores the same user@uri key that the comparison above checks
                ' against.
                clsTV.InitialDir = e.ftpProps.Credentials.UserName & "@" & e.ftpProps.FullUri.ToString()
                Me.Text = clsTV.InitialDir
                ' Callers that set _blnDontAddFolder can navigate without the folder being added
                ' to the folder list.
                If Not _blnDontAddFolder Then
                    gStatus = "frmMainclsTV_FTPFolderSelected addPathToFolders"
                    AddPathToFolders(e.ftpProps, Nothing)
                End If
            End If
        End If
    End Sub
    Private Sub mnuShowPicturesFTPWebDav_Click(sender As Object, e As System.EventArgs) Handles mnuShowPicturesFTPWebDav.Click
        ' The menu shows pictures when checked, while the list view flag suppresses drawing, hence
        ' the negation.
        Listview.blnDontDrawItemFTPWebDav = Not mnuShowPicturesFTPWebDav.Checked
    End Sub


    Private Sub clsTV_BeforeSelect(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles clsTV.BeforeSelect
        ' FTP/WebDav nodes are loaded by the FTPFolderSelected handler; every other node goes
        ' through clsTV_Enter before the selection changes.
        If e.Node.Tag IsNot Nothing AndAlso TypeOf e.Node.Tag Is clsFTPWebDav.FTPProps Then
        Else
            clsTV_Enter(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Shows a progress form and gives it a second to paint, then checks for an update. The update
    ''' runs when checkForUpdate reports one or in debug mode.
    ''' </summary>
    Private Sub mnuUpdate_Click(sender As System.Object, e As System.EventArgs) Handles mnuUpdate.Click
        gStatus = "frmMain.mnuUpdate_Click Start"

        Using frmProgress = New frmProgress
            frmProgress.Text = GetLang("Updating", "Bitte warten!", Me)
            frmProgress.Show()
            frmProgress.BringToFront()
            DoEvents(1000)

            checkForUpdate()
            If gblnUpdateAvailable OrElse gDebug Then

                Try

                    Dim autoEvent As IAsyncResult
                    Dim Updelegate As New UpdateDelegate(AddressOf UpdateDel)
                    ' BeginInvoke runs UpdateDel on a thread-pool thread; the loop keeps pumping
                    ' messages so the window stays responsive until it completes, and EndInvoke
                    ' then returns its Boolean result.
                    autoEvent = Updelegate.BeginInvoke(Nothing, Nothing)
                    Do Until autoEvent.IsCompleted
                        gApplication.DoEvents()
                    Loop
                    Dim blnOK As Boolean = Updelegate.EndInvoke(autoEvent)

                    ' The camera handler is removed after every update attempt, and its own Try
                    ' keeps a failure there from hiding the result message.
                    Try
                        clsWIA.UnRegisterWiaCamera()
                    Catch ex As Exception
                        clsErrorHandling.HandleError(ex, "frmMain.mnuUpdate_Click")
                    End Try

                    If blnOK Then
                        MessageBox.Show(GetLang("UpdateSuccessfull", "Das Update war erfolgreich!" & vbNewLine & "Bitte starten Sie die Anwendung neu vom Startmenü aus (nicht vom Desktop)!", "general"), "Successful!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Else
                        MessageBox.Show(GetLang("UpdateNotSuccessfull", "Das Update ist fehlgeschlagen!", "general"), "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Catch ex As Exception
                    MsgBox("Error! " & ex.Message)
                Finally
                    ' Clearing the flag makes the next click check again instead of reusing an old
                    ' result.
                    gblnUpdateAvailable = False
                End Try
            Else
                If Not gblnUpdateHTTP Then
                    MessageBox.Show(GetLang("NoUpdate", "Kein Update gefunden!", "general"), "not found!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End If
            frmProgress.Hide()
        End Using
    End Sub
    Private Delegate Function UpdateDelegate() As Boolean
    ''' <summary>
    ''' Any exception from the ClickOnce update, for example when the application was not deployed
    ''' through ClickOnce, is logged and turned into False, so EndInvoke does not throw here.
    ''' </summary>
    Private Function UpdateDel() As Boolean
        Try
            My.Application.Deployment.Update()
            Return True
        Catch ex As Exception
            gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
            Return False
        End Try
    End Function


    Private Sub mnuRepeatSort_Click(sender As System.Object, e As System.EventArgs) Handles mnuRepeatSort.Click
        ' Sorts again on the column that was sorted last.
        Listview.Sort(Listview.LastSortColumn, True)
    End Sub
    Friend Sub mnuAddAutoPlayHandler_Click(sender As System.Object, e As System.EventArgs) Handles mnuAddAutoPlayHandler.Click
        ' Both AutoPlay handlers pass the same executable path and differ only in the third
        ' argument, False here and True in the remove handler.
        AutoPlayHandler("BrabeTro", IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe"), False, False)
    End Sub

    Friend Sub mnuRemoveAutoPlayHandler_Click(sender As System.Object, e As System.EventArgs) Handles mnuRemoveAutoPlayHandler.Click
        AutoPlayHandler("BrabeTro", IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe"), True, False)
    End Sub

    Private Sub mnuRemoveWIAHandler_Click(sender As System.Object, e As System.EventArgs) Handles mnuRemoveWIAHandler.Click
        Try
            clsWIA.UnRegisterWiaCamera()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "mnuRemoveWIAHandler")

        End Try
    End Sub

    Private Sub WIADev_OnEvent(EventID As String, DeviceID As String, ItemID As String) Handles _WIADev.OnEvent
        ' Images from the device that raised the event are copied into the folder the list view
        ' currently shows.
        clsWIA.TransferImages(DeviceID, Listview.path, False)
    End Sub

    Private Sub mnuAddWIACameraImport_Click(sender As System.Object, e As System.EventArgs) Handles mnuAddWIACameraImport.Click
        Try
            CheckForWIAAut()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub mnuRemoveCameraHandler_Click(sender As Object, e As System.EventArgs) Handles mnuRemoveCameraHandler.Click
        ' The major version is compared as a number. For example "6.1.7601" passes and
        ' "5.1.2600" fails unless the user is an administrator.
        If New Version(My.Computer.Info.OSVersion).Major >= 6 OrElse My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then
            Try
                ' On version 6 or later, or for an administrator, the helper program is started
                ' directly under the current account.
                Process.Start(IO.Path.Combine(My.Application.Info.DirectoryPath, "prjRemoveRegKeysKamera.exe"))
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "mnuRemoveCameraHandler")
            End Try
        Else
            If MessageBox.Show(GetLang("LoginAsAdminWiaUnregister", "Zum Entfernen des Kamera-Handlers sind Administratorrechte erforderlich!" & vbCrLf & "Möchten Sie sich als Administrator anmelden?", "general"), "Admin required!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Using frmLogon = New frmLogon
                    ' The logon dialog reappears after each failed or timed-out attempt and ends
                    ' when the user cancels it or the helper exits in time.
                    Do Until frmLogon.ShowDialog() <> Windows.Forms.DialogResult.OK
                        Dim sec As New Security.SecureString
                        ' ProcessStartInfo.Password only accepts a SecureString, so the typed
                        ' password is copied into one character by character.
                        For Each c As Char In frmLogon.txtPassword.Text.ToCharArray
                            sec.AppendChar(c)
                        Next
                        Dim psi As New ProcessStartInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "prjRemoveRegKeysKamera.exe"), "")
                        With psi
                            .Password = sec
                            .UserName = frmLogon.txtUserName.Text
                            .Domain = ""
                            .CreateNoWindow = True
                            ' Starting a process under other credentials requires UseShellExecute
                            ' to be False.
                            .UseShellExecute = False
                        End With

                        Try
                            Using prc As Process = Process.Start(psi)
                                ' Waits up to 30000 ms, that is 30 seconds; a timeout is raised as
                                ' an exception so the message box shows it and the loop asks
                                ' again.
                                If prc.WaitForExit(30000) Then
                                    Exit Do
                                Else
                                    Throw New ApplicationException("RegisterApp failed!")
                                End If
                            End Using
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                    Loop
                End Using
            End If
        End If
    End Sub


    Private Sub ScanToolStripButton_Click(sender As System.Object, e As System.EventArgs) Handles ScanToolStripButton.Click
        ' The scan button reuses the TWAIN acquire handler.
        mnuTwainAcquire_Click(sender, e)
    End Sub

    Private Sub mnuRotate180_Click(sender As Object, e As System.EventArgs) Handles mnuRotate180.Click
        gStatus = "frmMain.mnuRotateLeft_Click STart"

        Dim TmpLVItem As ListViewItem
        Dim parentUndo As clsUndo
        Dim intDoneVirtual As Integer
        Dim intDone As Integer
        ' A parent undo entry is created only when more than one item is selected, so
        ' RotateFlipImage adds each rotation under it and one undo reverses the whole batch.
        If (Listview.VirtualMode AndAlso Listview.ColSelected.Count > 1) OrElse (Not Listview.VirtualMode AndAlso Listview.SelectedItems.Count > 1) Then
            parentUndo = AddToUndo("", "", GetLang("Rotate", "Drehen", "general"), clsUndo.EnumActionType.Rotate180, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")
        Else
            parentUndo = Nothing
        End If

        If Listview.VirtualMode Then
            ' In virtual mode the collected selection is used and each item's Selected state is
            ' checked again; only rotated items advance the bar, so with 3 selected it runs 1, 2,
            ' 3 of 3.
            For Each TmpLVItem In Listview.ColSelected
                If TmpLVItem.Selected Then
                    RotateFlipImage(TmpLVItem, RotateFlipType.Rotate180FlipNone, -1, parentUndo)

                    gStatusProgressbar.Visible = True
                    gStatusProgressbar.Maximum = Listview.ColSelected.Count
                    intDoneVirtual += 1
                    gStatusProgressbar.Value = intDoneVirtual
                End If
            Next
        Else
            ' Here the bar advances for every item enumerated, with Maximum set to the selection
            ' count.
            For Each TmpLVItem In Listview.SelectedItems
                gStatus = "frmMain.mnuRotateLeft_Click Rotate Item " & TmpLVItem.Index & " of " & Listview.SelectedItems.Count
                SetStatusLabel(GetLang("Rotate", "Drehe", Me) & " " & TmpLVItem.Name)

                If TmpLVItem.Selected Then
                    RotateFlipImage(TmpLVItem, RotateFlipType.Rotate180FlipNone, -1, parentUndo)
                End If

                gStatusProgressbar.Visible = True
                gStatusProgressbar.Maximum = Listview.SelectedItems.Count
                intDone += 1
                gStatusProgressbar.Value = intDone
            Next
        End If
        ' The parent entry is added to the undo list only if at least one rotation was recorded
        ' under it.
        If parentUndo IsNot Nothing AndAlso parentUndo.Subitems.Count > 0 Then AddToUndo(parentUndo, Nothing)
        gStatusProgressbar.Visible = False
    End Sub

    Private Sub clsTV_DeleteDirOrFile(ByVal Sender As Object, e As prjFTP.clsFTPFolderTreeview.DeleteDirOrFileEventArgs) Handles clsTV.DeleteDirOrFile
        ' Passes the tree's parent undo entry on, so the deletion joins the caller's undo group.
        DeleteDirOrFile(e.Name, e.ParentUndo)
    End Sub
End Class
