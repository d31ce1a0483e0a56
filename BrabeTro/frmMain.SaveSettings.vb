' Saves and restores the main window's settings under the "PhotoPrinter"/"Settings" section
' through ClsGlobal.SaveSetting. It also adds or removes a Send To shortcut, offers to import a
' settings file from an earlier install, and works out which sqlite database file to open.
' CheckDBPath may copy the database into the user's Personal folder. When no file is found, it
' falls back to SelectDatabase, which fills DBPath through its ByRef parameter and sets the DBFile
' member. Option Compare Text makes the `=` and `<>` string comparisons here ignore case,
' including the language check, the DatabaseCopied check and the full-path comparison before
' copying.
Option Compare Text

Imports System.Runtime.InteropServices


Imports System.Drawing.Printing

Imports prjFTP
Imports LibBrabeTro

Imports PictureListView
Imports System.IO
Imports System.IO.Path

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

#Region "Raw-Converter"
#End Region

    ''' <summary>
    ''' SaveSettings writes this flag under "blnDataTreeviewSelected", so its value at shutdown is
    ''' what gets stored.
    ''' </summary>
    Dim _blnDataTreeviewSelected As Boolean

    Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip

#Region " Form Save/Restore "
    Private Sub SaveSettings()

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "LastSortColumn", Listview.LastSortColumn)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "blnDontDrawItemFTPWebDav", Listview.blnDontDrawItemFTPWebDav)
        ' Joins each column's LastSort value with commas, one entry per column in index order. For
        ' example, three columns returning 1, 0 and 2 give "1,0,2".
        Dim SortArr As String = ""

        For i = 0 To Listview.Columns.Count - 1
            If Not String.IsNullOrEmpty(SortArr) Then SortArr &= ","
            SortArr &= Listview.LastSort(i)
        Next

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "blnSimpleMapi", _blnSimpleMapi)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "LastSort", SortArr)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "AutoCorrectThreshhold", clsGrafics.AutoCorrectThreshhold)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "SendToPath", ClsGlobal.SendToPathThunderBird)

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "InitialDir", clsTV.InitialDir)

        ' Stores 0 when nothing is selected or when the selected row is in any state other than
        ' Unchanged (Added, Modified, Deleted, Detached). Only the ID of a row already committed
        ' is kept.
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "InitialPCatID", If(clsTVData.SelPCat Is Nothing OrElse clsTVData.SelPCat.RowState <> DataRowState.Unchanged, 0, clsTVData.SelPCat.ID))
        ' If no node is selected, nothing is written, and the previously stored path stays in the
        ' settings.
        If clsTVData.SelectedNode IsNot Nothing Then
            ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "clsTVDataPath", clsTVData.SelectedNode.FullPath)
        End If
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "blnDataTreeviewSelected", _blnDataTreeviewSelected)

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "LastPic", Listview.SelImagePath)


        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "PicsPerPage", _picsPerPage)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "nudPicsPerPage", frmSettings.nudPicsPerPage.Value)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "PrintWidth", _PrintWidth)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "PrintHeight", _PrintHeight)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "FitToPage", _blnFitToPage)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "ThumbSize", Listview.ThumbSize)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "FolderPreview", Listview.FolderPreview)

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "View", CInt(Listview.View))


        ' Stored as Rectangle.ToString text such as "{X=10,Y=20,Width=800,Height=600}". Whatever
        ' reads it back has to parse that format.
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "Bounds", Me.Bounds.ToString)
        ' The viewer form may not have been created yet. This line and the other _frmViewer lines
        ' then skip writing, so the earlier stored values remain.
        If _frmViewer IsNot Nothing Then ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmViewer_Bounds", _frmViewer.Bounds.ToString)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "Split", CInt(SplitContainer.SplitterDistance))
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "Split2", CInt(SplitContainer1.SplitterDistance))
        ' Margins are written only after _blnMarginSet is set. Otherwise the stored PrintMargins
        ' value is left untouched.
        If _blnMarginSet Then ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "PrintMargins", PageSetupDialog1.PageSettings.Margins.ToString)

        ' Unlike the other Boolean values, this one is passed as the string "True" or "False".
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "StatusStripVisible", StatusStrip.Visible.ToString)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "FoldersVisible", FoldersToolStripMenuItem.Checked)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "ToolbarVisible", ToolStrip.Visible)

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "ShowSubFolders", mnuShowSubfolders.Checked)

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "MultiThread", Listview.MultiThread)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "MaxThreads", Listview.MaxThreads)

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "cmnuUpdateExif", Listview.cmnuUpdateExif.Checked)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "TVData.cmnuUpdateExif", clsTVData.blnUpdateExif)

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RawCommand", _RawCommand)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RawFastCommand", _RawFastCommand)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RawExt", _RawExt)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RawProgram", _RawProgram)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RawConvertCommand", _RawConvertCommand)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "ShowRaw", _ShowRaw)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "ThumbsFast", Listview.ThumbsFast)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "SaveRawThumbs", _SaveRawThumbs)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "LoadPicsOnScroll", _LoadPicsOnScroll)

        If _frmViewer IsNot Nothing Then ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "FitToPrint", _frmViewer.mnuFitToPrint.Checked)

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "OpenWithAutoMenuMain", _OpenWithAutoMenu)
        If _frmViewer IsNot Nothing Then ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "OpenWithAutoMenuViewer", _frmViewer.OpenWithautoMenu)
        If _frmViewer IsNot Nothing Then ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "SlideShowTimerMS", _frmViewer.SlideShowTimerMS)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "FileMulti", Listview.FileMulti)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "jpgCompression", clsGrafics.jpgCompression)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "Language", ClsGlobal.Language)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "PromptToSaveChanges", ClsGlobal.PromptToSaveChanges)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "VirtualMode", mnuVirtual.Checked)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "UseEmbeddedColorProfile", clsGrafics.UseEmbeddedColorProfile)
    End Sub

    ''' <summary>
    ''' Creates BrabeTro.lnk in the user's SendTo folder, pointing at BrabeTro.exe in the
    ''' application directory, and records RegSendTo = True. OrElse short-circuits, so the question
    ''' is shown only when blnPrompt is True. Returns True only when the shortcut was saved and
    ''' False when the user answers No. If ShellLink.Save throws, the exception propagates and
    ''' RegSendTo is not written.
    ''' </summary>
    Friend Function RegisterSendTO(ByVal blnPrompt As Boolean) As Boolean
        Dim strPathName As String
        strPathName = Environment.GetFolderPath(Environment.SpecialFolder.SendTo)
        If blnPrompt = False OrElse
        MessageBox.Show(ClsGlobal.GetLang("AddToSendTo", "Möchten Sie das Programm unter ""Senden an"" eintragen?", "general"), "AddToSendTo",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Dim f As New ShellLink
            f.Path = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "BrabeTro.exe")
            f.IconPath = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "BrabeTro.exe")
            f.WorkingDirectory = My.Application.Info.DirectoryPath
            f.Save(System.IO.Path.Combine(strPathName, "BrabeTro.lnk"))
            ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RegSendTo", True)
            Return True
        End If
        Return False
    End Function

    Friend Sub UnRegisterSendTO()
        Dim strPathName As String
        strPathName = Environment.GetFolderPath(Environment.SpecialFolder.SendTo)
        ' The question is asked only when the shortcut file exists. If the user says No, nothing
        ' is deleted.
        If File.Exists(System.IO.Path.Combine(strPathName, "BrabeTro.lnk")) AndAlso
        MessageBox.Show(ClsGlobal.GetLang("RemoveFromSendTo", "Möchten Sie das Programm von ""Senden an"" entfernen?", "general"), "AddToSendTo", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Try
                File.Delete(System.IO.Path.Combine(strPathName, "BrabeTro.lnk"))
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
        ' Runs on every call, even when no shortcut existed or the user declined. RegSendTo
        ' therefore always ends up False after this method.
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RegSendTo", False)
    End Sub


#End Region

    ''' <summary>
    ''' Only acts when the current settings file does not exist yet. It finds an earlier install
    ''' folder in this order: the VB setting BrabeTro/Settings/Path, then HKCU\Software\BrabeTro,
    ''' and only if both are empty, HKCU\Software\PhotoPrinter. It then offers to copy that folder's
    ''' settings XML into gPhotoPrinterSettingsPath.
    ''' </summary>
    Private Sub CheckForPreviousVersion()
        If Not File.Exists(ClsGlobal.gPhotoPrinterSettingsPath) Then
            ' VB GetSetting reads the VB and VBA Program Settings registry area. The
            ' Software\BrabeTro key is the fallback.
            Dim strapppath = GetSetting("BrabeTro", "Settings", "Path", "")
            If String.IsNullOrEmpty(strapppath) Then
                Dim regkey As Microsoft.Win32.RegistryKey
                regkey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\BrabeTro", False)
                If regkey IsNot Nothing Then
                    strapppath = regkey.GetValue("Path", Nothing)
                    regkey.Close()
                End If
            End If
            If Not String.IsNullOrEmpty(strapppath) Then
                Dim strOldSettingsFile As String = Combine(strapppath, "BrabeTroSettings.XML")
                If File.Exists(strOldSettingsFile) Then
                    ' The language from the old location is applied before the question is shown,
                    ' so GetLang on the next prompt uses that language. "Deutsch" is the default.
                    Dim strLanguage As String = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "Language", "Deutsch", strapppath)
                    If strLanguage <> ClsGlobal.Language Then
                        ClsGlobal.Language(False) = strLanguage
                    End If
                    If MessageBox.Show(
                        ClsGlobal.GetLang("ImportSettings", "Möchten Sie die Einstellungen aus der letzten Version importieren?", Me),
                        "Import settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        Try
                            ' File.Copy is called without overwrite. The target was missing at the
                            ' check above, so a copy error only appears in the message box.
                            File.Copy(Combine(strapppath, "BrabeTroSettings.XML"), ClsGlobal.gPhotoPrinterSettingsPath)
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                    End If
                End If
            Else
                ' Reached only when neither BrabeTro lookup produced a path. The older
                ' PhotoPrinter key and file name are tried instead.
                Dim regkey As Microsoft.Win32.RegistryKey
                regkey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\PhotoPrinter", False)
                If regkey IsNot Nothing Then
                    strapppath = regkey.GetValue("Path", Nothing)
                    regkey.Close()
                    If Not String.IsNullOrEmpty(strapppath) Then
                        Dim strOldSettingsFile As String = Combine(strapppath, "PhotoPrinterSettings.XML")
                        If File.Exists(strOldSettingsFile) Then
                            Dim strLanguage As String = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "Language", "Deutsch", strapppath)
                            If strLanguage <> ClsGlobal.Language Then
                                ClsGlobal.Language(False) = strLanguage
                            End If
                            If MessageBox.Show(
                                ClsGlobal.GetLang("ImportSettings", "Möchten Sie die Einstellungen aus der letzten Version importieren?", Me),
                                "Import settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                Try
                                    File.Copy(Combine(strapppath, "PhotoPrinterSettings.XML"), ClsGlobal.gPhotoPrinterSettingsPath)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Runs on every start, whether or not anything was imported. It records the current
        ' application folder where the first lookup above reads it.
        SaveSetting("BrabeTro", "Settings", "Path", My.Application.Info.DirectoryPath)
    End Sub

    ''' <summary>
    ''' Returns the full path of the database file to open. The copy branch is entered when DBErr is
    ''' True, or when DBPath\DBFile exists and either the -tp argument was given or DBPath lies
    ''' under the parent of LocalApplicationData while DatabaseCopied is still "False". Otherwise
    ''' the stored DBPath is resolved, and the user is asked to pick a file if none exists there.
    ''' </summary>
    Private Function CheckDBPath(ByVal DBPath As String, ByVal DBFile As String, Optional ByVal DBErr As Boolean = False) As String
        ClsGlobal.gStatus = "frmMain.CheckDBPath Start"
        Dim strNewPath As String

        Dim blnErr As Boolean

        Dim strLocPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' Takes the parent folder, e.g. ...\AppData\Local becomes ...\AppData, so Roaming paths
        ' also match the IndexOf test.
        strLocPath = System.IO.Path.GetDirectoryName(strLocPath)

        Dim strOldPath As String = Combine(DBPath, DBFile)

        ' A missing DatabaseCopied setting defaults to "False", so a first run counts as not yet
        ' copied.
        If DBErr OrElse
        (File.Exists(strOldPath) AndAlso
         (My.Application.CommandLineArgs.Contains("-tp") OrElse
         (DBPath.IndexOf(strLocPath) <> -1 AndAlso
         ClsGlobal.GetSetting("PhotoPrinter", "Settings", "DatabaseCopied", CStr(False), "") = CStr(False)))) Then
            ' With DBErr the copy question is skipped and the code goes straight to copying.
            If Not DBErr Then
                If MsgBox(
                ClsGlobal.GetLang("CopyToPersonal", "Möchten Sie dass die Datenbank in den Ordner Eigene Dateien kopiert wird?", Me),
                MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then GoTo Zweig1
            End If
Zweig:

            ' The target is a BrabeTro folder inside the user's Personal (Documents) folder.
            strNewPath = Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "BrabeTro")
            ClsGlobal.gStatus = "frmMain.CheckDBPath TestPath"
            Try
                ClsGlobal.gStatus = "frmMain.CheckDBPath mkdir"
                ' A failure to create the folder is shown but does not stop the copy attempt
                ' below.
                If Not ClsGlobal.DirectoryExists(strNewPath) Then MkDir(strNewPath)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            ClsGlobal.gStatus = "frmMain.CheckDBPath Filecopy"
            Try
                If File.Exists(Combine(strNewPath, DBFile)) Then
                    If MessageBox.Show(String.Format(ClsGlobal.GetLang("Overwrite", "Die Datei {0} existiert bereits! Überschreiben?", Me), DBFile), "Overwrite", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        ' Skips the delete and copy when both names resolve to the same file. The
                        ' comparison ignores case because of Option Compare Text.
                        If GetFullPath(strOldPath) <> GetFullPath(Combine(strNewPath, DBFile)) Then
                            File.Delete(Combine(strNewPath, DBFile))
                            File.Copy(strOldPath, Combine(strNewPath, DBFile))
                        End If

                        strOldPath = Combine(strNewPath, DBFile)

                        ' Resets the copied file's attributes to normal, which clears read-only.
                        SetAttr(strOldPath, vbNormal)

                    Else
                        ' Declining the overwrite leads to this second question. Yes keeps the
                        ' existing target file; No marks the step as failed, so the old location
                        ' is stored instead.
                        If MessageBox.Show(
                            ClsGlobal.GetLang("LoadExistingDatabase", "Möchten Sie die vorhandene Datenbank laden?", Me),
                            "LoadExistingDB", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                            DBPath = strNewPath
                        Else
                            blnErr = True
                        End If
                    End If
                Else
                    File.Copy(strOldPath, Combine(strNewPath, DBFile))

                    strOldPath = Combine(strNewPath, DBFile)

                    SetAttr(strOldPath, vbNormal)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                blnErr = True
            End Try

            If Not blnErr Then
                ClsGlobal.gStatus = "frmMain.CheckDBPath SaveSetting"
                ' Rebuilt here so the returned and stored path point into the Personal folder,
                ' including the case where an existing file there was chosen without copying.
                strOldPath = Combine(strNewPath, DBFile)
                ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "DBPath", strOldPath)
                DBPath = strNewPath

            Else
                ' Stores whatever strOldPath holds when the failure occurred: the original file,
                ' or the new copy if the error came after the reassignment.
                ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "DBPath", strOldPath)
            End If
            GoTo Zweig3
' The user lands here after declining the copy. Answering No here jumps back to Zweig and copies
' anyway, so the loop ends only by confirming the refusal with Yes.
Zweig1:
            If MsgBox(
            ClsGlobal.GetLang("CopyReallyNotToPersonal", "Möchten Sie die Datenbank wirklich nicht in den Ordner Eigene Dateien kopieren?" & vbCrLf & "Die Daten werden dann bei einem Update unter Umständen gelöscht!", Me),
            MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                GoTo Zweig
            End If

Zweig3:
            ' Set after both a copy attempt and a confirmed refusal. Later starts then skip the
            ' copy question unless -tp is given or DBErr is passed.
            ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "DatabaseCopied", True)
        Else

            ' The stored DBPath can be either a full file path (as written above and by
            ' SelectDatabase) or a folder. The next check handles both forms.
            DBPath = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "DBPath", DBPath, "")


            If Not File.Exists(DBPath) Then
                strOldPath = Combine(DBPath, DBFile)
            Else
                strOldPath = DBPath
            End If

            If Not File.Exists(strOldPath) Then
                ' blnNotFound changes the dialog title to the "not found" message, and blnSave
                ' stores the chosen file as DBPath.
                strOldPath = SelectDatabase(DBPath, True, True)
            End If
        End If

        ClsGlobal.gStatus = "frmMain.CheckDBPath Finished"

        Return strOldPath
    End Function

    ''' <summary>
    ''' When the user confirms, DBPath is set to the chosen file's folder, the DBFile member to its
    ''' name, and, if blnSave is True, the DBPath setting to the full file path. It returns the
    ''' dialog's FileName whether or not the user confirmed.
    ''' </summary>
    Friend Function SelectDatabase(ByRef DBPath As String, Optional ByVal blnNotFound As Boolean = False, Optional blnSave As Boolean = True) As String
        Dim OpenDBDialog As New OpenFileDialog

        Dim strAppPathDB As String

        Using OpenDBDialog
            OpenDBDialog.DefaultExt = "sqlite"
            ' Together with the filter, the dialog can only be confirmed on a file that already
            ' exists.
            OpenDBDialog.CheckFileExists = True
            OpenDBDialog.Filter = ClsGlobal.GetLang("OpenDatabaseFilter",
                                                    "SQLITE-Dateien (*.sqlite)|*.sqlite", Me)
            If blnNotFound Then OpenDBDialog.Title = ClsGlobal.GetLang("DatabaseNotFound",
                                                                       "Die Datenbank wurde nicht gefunden! Bitte wählen Sie eine Datenbank aus!", Me)
            If OpenDBDialog.ShowDialog = DialogResult.OK Then
                strAppPathDB = OpenDBDialog.FileName
                DBFile = GetFileName(OpenDBDialog.FileName)
                DBPath = GetDirectoryName(strAppPathDB)
                ClsGlobal.gStatus = "frmMain.SelectDatabase SaveSetting"
                If blnSave Then ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "DBPath", OpenDBDialog.FileName)
            End If
            SelectDatabase = OpenDBDialog.FileName
        End Using
    End Function

End Class
