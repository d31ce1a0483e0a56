' Persists the main window's state and handles setup chores around it: layout, list view, print,
' raw-file and viewer options are written under the PhotoPrinter/Settings key; a Send To shortcut
' is added or removed; a settings XML from an earlier install is imported when the current one is
' missing; and the SQLite database is located. CheckDBPath decides whether the database sits under
' the folder above LocalApplicationData and offers to copy it into Personal\BrabeTro. When it does
' not, it falls back to the saved DBPath and then to SelectDatabase. SelectDatabase reports the
' chosen folder back through its ByRef argument and the DBFile member. Option Compare Text makes
' string comparisons with = and <> case-insensitive, such as the language check.
Option Compare Text

#Region "Imports"
Imports System.Data.SqlClient
Imports System.IO
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Data.SQLite
Imports System.Xml
Imports System.Security.AccessControl
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

#Region "Settings"

    ''' <summary>
    ''' Save program settings to registry
    ''' </summary>
    Private Sub SaveSettings()
        SaveSetting("PhotoPrinter", "Settings", "LastSortColumn", CStr(Listview.LastSortColumn))
        SaveSetting("PhotoPrinter", "Settings", "blnDontDrawItemFTPWebDav", CStr(Listview.blnDontDrawItemFTPWebDav))

        ' Builds one comma-joined entry per list view column, in column order; the separator is
        ' added only before the second and later entries, so three columns give three values
        ' joined by two commas.
        Dim strSort As String = ""
        Dim i As Integer

        For i = 0 To Listview.Columns.Count - 1
            If Not String.IsNullOrEmpty(strSort) Then strSort &= ","
            strSort &= CStr(Listview.LastSort(i))
        Next

        SaveSetting("PhotoPrinter", "Settings", "blnSimpleMapi", CStr(_blnSimpleMapi))
        SaveSetting("PhotoPrinter", "Settings", "LastSort", strSort)
        SaveSetting("PhotoPrinter", "Settings", "AutoCorrectThreshhold", CStr(clsGrafics.AutoCorrectThreshhold))
        SaveSetting("PhotoPrinter", "Settings", "SendToPath", CStr(SendToPathThunderBird))

        SaveSetting("PhotoPrinter", "Settings", "InitialDir", clsTV.InitialDir)
        ' Stores 0 when no category is selected, or when its row is added, modified, deleted or
        ' detached, so only the ID of an unchanged, already-saved row is kept.
        SaveSetting("PhotoPrinter", "Settings", "InitialPCatID", CStr(If(clsTVData.SelPCat Is Nothing OrElse clsTVData.SelPCat.RowState <> DataRowState.Unchanged, 0, clsTVData.SelPCat.ID)))
        ' Written only when a node is selected; otherwise the previously stored path stays in
        ' place.
        If clsTVData.SelectedNode IsNot Nothing Then SaveSetting("PhotoPrinter", "Settings", "clsTVDataPath", clsTVData.SelectedNode.FullPath)
        SaveSetting("PhotoPrinter", "Settings", "blnDataTreeviewSelected", CStr(_blnDataTreeviewSelected))
        SaveSetting("PhotoPrinter", "Settings", "LastPic", Listview.SelImagePath)
        SaveSetting("PhotoPrinter", "Settings", "PicsPerPage", CStr(_picsPerPage))
        SaveSetting("PhotoPrinter", "Settings", "nudPicsPerPage", CStr(frmSettings.nudPicsPerPage.Value))
        SaveSetting("PhotoPrinter", "Settings", "PrintWidth", CStr(_PrintWidth))
        SaveSetting("PhotoPrinter", "Settings", "PrintHeight", CStr(_PrintHeight))

        SaveSetting("PhotoPrinter", "Settings", "FitToPage", CStr(_blnFitToPage))

        SaveSetting("PhotoPrinter", "Settings", "ThumbSize", CStr(Listview.ThumbSize))
        SaveSetting("PhotoPrinter", "Settings", "FolderPreview", CStr(Listview.FolderPreview))
        SaveSetting("PhotoPrinter", "Settings", "View", CStr(Listview.View))
        ' Stored as Rectangle.ToString text in the form "{X=..,Y=..,Width=..,Height=..}", so
        ' whatever reads it back must parse that format.
        SaveSetting("PhotoPrinter", "Settings", "Bounds", Me.Bounds.ToString)
        ' Viewer keys (bounds here, plus FitToPrint, OpenWithAutoMenuViewer and SlideShowTimerMS
        ' below) are written only when the viewer form exists, so earlier stored values survive a
        ' session without it.
        If _frmViewer IsNot Nothing Then SaveSetting("PhotoPrinter", "Settings", "frmViewer_Bounds", _frmViewer.Bounds.ToString)
        SaveSetting("PhotoPrinter", "Settings", "Split", CStr(SplitContainer.SplitterDistance))
        SaveSetting("PhotoPrinter", "Settings", "Split2", CStr(SplitContainer1.SplitterDistance))

        ' Margins are saved only once _blnMarginSet is true, so default page margins never
        ' overwrite a stored value.
        If _blnMarginSet Then SaveSetting("PhotoPrinter", "Settings", "PrintMargins", PageSetupDialog1.PageSettings.Margins.ToString)

        SaveSetting("PhotoPrinter", "Settings", "StatusStripVisible", StatusStrip.Visible.ToString)
        SaveSetting("PhotoPrinter", "Settings", "FoldersVisible", CStr(FoldersToolStripMenuItem.Checked))
        SaveSetting("PhotoPrinter", "Settings", "ToolbarVisible", CStr(ToolStrip.Visible))

        SaveSetting("PhotoPrinter", "Settings", "ShowSubFolders", CStr(mnuShowSubfolders.Checked))

        SaveSetting("PhotoPrinter", "Settings", "MultiThread", CStr(Listview.MultiThread))
        SaveSetting("PhotoPrinter", "Settings", "MaxThreads", CStr(Listview.MaxThreads))

        SaveSetting("PhotoPrinter", "Settings", "cmnuUpdateExif", CStr(Listview.cmnuUpdateExif.Checked))
        SaveSetting("PhotoPrinter", "Settings", "TVData.cmnuUpdateExif", CStr(clsTVData.blnUpdateExif))
        SaveSetting("PhotoPrinter", "Settings", "RawCommand", _RawCommand)
        SaveSetting("PhotoPrinter", "Settings", "RawFastCommand", _RawFastCommand)
        SaveSetting("PhotoPrinter", "Settings", "RawExt", _RawExt)
        SaveSetting("PhotoPrinter", "Settings", "RawProgram", _RawProgram)
        SaveSetting("PhotoPrinter", "Settings", "RawConvertCommand", _RawConvertCommand)
        SaveSetting("PhotoPrinter", "Settings", "ShowRaw", CStr(_ShowRaw))
        SaveSetting("PhotoPrinter", "Settings", "ThumbsFast", CStr(Listview.ThumbsFast))
        SaveSetting("PhotoPrinter", "Settings", "SaveRawThumbs", CStr(_SaveRawThumbs))
        SaveSetting("PhotoPrinter", "Settings", "LoadPicsOnScroll", CStr(_LoadPicsOnScroll))

        If _frmViewer IsNot Nothing Then
            SaveSetting("PhotoPrinter", "Settings", "FitToPrint", CStr(_frmViewer.mnuFitToPrint.Checked))
        End If
        SaveSetting("PhotoPrinter", "Settings", "OpenWithAutoMenuMain", _OpenWithAutoMenu)
        If _frmViewer IsNot Nothing Then SaveSetting("PhotoPrinter", "Settings", "OpenWithAutoMenuViewer", _frmViewer.OpenWithautoMenu)
        If _frmViewer IsNot Nothing Then SaveSetting("PhotoPrinter", "Settings", "SlideShowTimerMS", CStr(_frmViewer.SlideShowTimerMS))
        SaveSetting("PhotoPrinter", "Settings", "FileMulti", CStr(Listview.FileMulti))
        SaveSetting("PhotoPrinter", "Settings", "jpgCompression", CStr(clsGrafics.jpgCompression))
        SaveSetting("PhotoPrinter", "Settings", "Language", ClsGlobal.Language(True))
        SaveSetting("PhotoPrinter", "Settings", "PromptToSaveChanges", CStr(PromptToSaveChanges))

        SaveSetting("PhotoPrinter", "Settings", "VirtualMode", CStr(mnuVirtual.Checked))
        SaveSetting("PhotoPrinter", "Settings", "UseEmbeddedColorProfile", CStr(clsGrafics.UseEmbeddedColorProfile))

    End Sub

#End Region

    ''' <summary>
    ''' Creates BrabeTro.lnk in the user's Send To folder, pointing at BrabeTro.exe in the
    ''' application folder and using it as the icon. When blnPrompt is true, the user must answer
    ''' Yes first; otherwise the shortcut is created directly. On success RegSendTo is stored as
    ''' True and True is returned; when declined, nothing is written and False is returned. Errors
    ''' from ShellLink.Save are not caught here.
    ''' </summary>
    Friend Function RegisterSendTO(ByVal blnPrompt As Boolean) As Boolean

        Dim dr As DialogResult

        Dim strSendTo As String = Environment.GetFolderPath(Environment.SpecialFolder.SendTo)
        Dim blnContinue As Boolean

        If blnPrompt Then
            dr = MessageBox.Show(GetLang("AddToSendTo", "Möchten Sie das Programm unter ""Senden an"" eintragen?", "general"), "AddToSendTo", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If dr = Windows.Forms.DialogResult.Yes Then blnContinue = True
        Else
            blnContinue = True
        End If
        If blnContinue Then
            Dim sc As New ShellLink()
            sc.Path = Path.Combine(My.Application.Info.DirectoryPath, "BrabeTro.exe")
            sc.IconPath = Path.Combine(My.Application.Info.DirectoryPath, "BrabeTro.exe")
            sc.WorkingDirectory = My.Application.Info.DirectoryPath
            sc.Save(Path.Combine(strSendTo, "BrabeTro.lnk"))
            ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RegSendTo", CStr(True))
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The shortcut is deleted only if it exists and the user confirms, and delete errors are shown
    ''' in a message box. RegSendTo is set to False in every case, including refusal or failure.
    ''' </summary>
    Friend Sub UnRegisterSendTO()

        Dim strSendTo As String = Environment.GetFolderPath(Environment.SpecialFolder.SendTo)
        Dim dr As DialogResult

        If File.Exists(Path.Combine(strSendTo, "BrabeTro.lnk")) Then
            dr = MessageBox.Show(GetLang("RemoveFromSendTo", "Möchten Sie das Programm von ""Senden an"" entfernen?", "general"), "AddToSendTo", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If dr = Windows.Forms.DialogResult.Yes Then
                Try
                    File.Delete(Path.Combine(strSendTo, "BrabeTro.lnk"))
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
        End If

        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RegSendTo", CStr(False))

    End Sub


#Region "Settingsinstallation"

    ''' <summary>
    ''' Check if a previous Version exists and if there are new settings 
    '''  then install them to the current version
    ''' </summary>
    Private Sub CheckForPreviousVersion()
        ' Import is attempted only when the current settings file is missing. Lookup order is the
        ' VB settings key BrabeTro/Settings/Path, then HKCU\Software\BrabeTro, and only if neither
        ' gives a path, HKCU\Software\PhotoPrinter with PhotoPrinterSettings.XML.
        If Not File.Exists(gPhotoPrinterSettingsPath) Then
            ' Falls die Datei nicht vorhanden ist, versuchen wir den vorherigen Verzeichnispfad herauszufinden
            ' erst schauen, ob Einträge in Registry vorhanden sind
            Dim oldpath As String = Interaction.GetSetting("BrabeTro", "Settings", "Path", "")
            ' Interaction.GetSetting reads the VB and VBA Program Settings key; this second lookup
            ' reads HKCU\Software\BrabeTro directly.
            If String.IsNullOrEmpty(oldpath) Then
                Dim key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\BrabeTro", False)
                If key IsNot Nothing Then
                    oldpath = CStr(key.GetValue("Path", Nothing, Microsoft.Win32.RegistryValueOptions.None))
                    key.Close()
                End If
            End If
            ' A path found here ends the search even when its BrabeTro XML is missing; the older
            ' PhotoPrinter key is tried only when no path was found.
            If Not String.IsNullOrEmpty(oldpath) Then
                Dim oldset As String = Path.Combine(oldpath, "BrabeTroSettings.XML")
                If File.Exists(oldset) Then
                    ' wenn dieses Verzeichnis den XML Pfad enthält, alte Settings anzeigen und ggf übernehmen lassen
                    Dim lng As String = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "Language", "Deutsch", oldpath)
                    If lng <> ClsGlobal.Language(True) Then
                        ClsGlobal.Language(False) = lng
                    End If

                    If MessageBox.Show(ClsGlobal.GetLang("ImportSettings", "Möchten Sie die Einstellungen aus der letzten Version importieren?", Me), "Import settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        Try
                            ' File.Copy does not overwrite; the target was absent at the check
                            ' above, and any copy error is only shown.
                            File.Copy(Path.Combine(oldpath, "BrabeTroSettings.XML"), gPhotoPrinterSettingsPath)
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                    End If

                End If
            Else
                ' falls die Settings auch nicht in der Registry gespeichert sind suchen wir im alten Verzeichnis
                ' nach den settings
                Dim key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\PhotoPrinter", False)
                If key IsNot Nothing Then
                    oldpath = CStr(key.GetValue("Path", Nothing, Microsoft.Win32.RegistryValueOptions.None))
                    key.Close()
                    If Not String.IsNullOrEmpty(oldpath) Then
                        Dim oldset As String = Path.Combine(oldpath, "PhotoPrinterSettings.XML")
                        If File.Exists(oldset) Then
                            ' gefunden
                            Dim lng As String = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "Language", "Deutsch", oldpath)
                            If lng <> ClsGlobal.Language(True) Then
                                ClsGlobal.Language(False) = lng
                            End If

                            If MessageBox.Show(ClsGlobal.GetLang("ImportSettings", "Möchten Sie die Einstellungen aus der letzten Version importieren?", Me), "Import settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                Try
                                    File.Copy(Path.Combine(oldpath, "PhotoPrinterSettings.XML"), gPhotoPrinterSettingsPath)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            End If
                        End If

                    End If
                End If

            End If

        End If

        ' Runs on every call and records the current application folder under the same key read at
        ' the top, so a later run from another folder finds this one as oldpath.
        Interaction.SaveSetting("BrabeTro", "Settings", "Path", My.Application.Info.DirectoryPath)

    End Sub

#End Region

    ''' <summary>
    ''' Check if Dabase path is within Windows directory and if database was already copied then copy Database 
    ''' </summary>
    Private Function CheckDBPath(ByVal DBPath As String, ByVal DBFile As String, Optional ByVal DBErr As Boolean = False) As String

        Dim blnError As Boolean

        ' gStatus is set at each stage to record how far the method got.
        gStatus = "frmMain.CheckDBPath Start"

        Dim strPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        strPath = Path.GetDirectoryName(strPath)

        Dim strDB As String = Path.Combine(DBPath, DBFile)
        Dim mystrPath As String
        ' Wenn die Datenbank im Windows Path ist, dann kopieren wir sie
        ' (sie sollte kein Systemverzeichnis sein)
        If DBErr = True OrElse (File.Exists(strDB) AndAlso (My.Application.CommandLineArgs.Contains("-tp") OrElse DBPath.IndexOf(strPath) <> -1 AndAlso GetSetting("PhotoPrinter", "Settings", "DatabaseCopied", CStr(False), "") = CStr(False))) Then
            If Not DBErr Then
                ' Declining jumps to Jump for a second confirmation. Answering No there returns to
                ' Test and copies anyway; Yes goes to Finish without copying.
                Dim dr As MsgBoxResult = MsgBox(ClsGlobal.GetLang("CopyToPersonal", "Möchten Sie dass die Datenbank in den Ordner Eigene Dateien kopiert wird?", Me), vbYesNo)
                If dr <> vbYes Then
                    GoTo Jump
                End If
            End If
            ' In den Eigene Daten Ordner kopieren
Test:
            mystrPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "BrabeTro")
            gStatus = "frmMain.CheckDBPath TestPath"
            ' Ordner anlegen
            Try
                gStatus = "frmMain.CheckDBPath mkdir"
                ' A failure to create the folder is only reported; the copy below then fails
                ' inside its own Try and sets blnError.
                If DirectoryExists(mystrPath) = False Then MkDir(mystrPath)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            gStatus = "frmMain.CheckDBPath Filecopy"
            ' Wir kopieren die Datenbank nur, falls noch keine vorhanden ist. 
            ' Falls doch fragen wir ob man die Datenbank überschreiben will oder ob man den verhandenen Pfad auswählen will
            Try
                If File.Exists(Path.Combine(mystrPath, DBFile)) Then
                    ' Datenbank schon vorhanden
                    If MessageBox.Show(String.Format(ClsGlobal.GetLang("Overwrite", "Die Datei {0} existiert bereits! Überschreiben?", Me), DBFile), "Overwrite", System.Windows.Forms.MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                        ' The full-path comparison skips delete-and-copy when source and target
                        ' are the same file, since deleting first would remove the only copy.
                        If Path.GetFullPath(strDB) <> Path.GetFullPath(Path.Combine(mystrPath, DBFile)) Then
                            File.Delete(Path.Combine(mystrPath, DBFile))
                            File.Copy(strDB, Path.Combine(mystrPath, DBFile))
                        End If
                        strDB = Path.Combine(mystrPath, DBFile)
                        SetAttr(strDB, vbNormal)
                    Else
                        If MessageBox.Show(ClsGlobal.GetLang("LoadExistingDatabase", "Möchten Sie die vorhandene Datenbank laden?", Me), "LoadExistingDB", System.Windows.Forms.MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                            ' Loading the existing copy changes only DBPath here; strDB is set to
                            ' that copy at the success step below.
                            DBPath = mystrPath
                        Else
                            ' Declining both questions marks an error, so the original strDB is
                            ' saved as DBPath and returned unchanged.
                            blnError = True
                        End If
                    End If
                Else
                    File.Copy(strDB, Path.Combine(mystrPath, DBFile))
                    strDB = Path.Combine(mystrPath, DBFile)
                    SetAttr(strDB, vbNormal)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                blnError = True
            End Try
            If Not blnError Then
                ' nur wenn die Datenbank kopiert werden konnte speichern wir ebenfalls den Pfad 
                ' falls nicht lassen wir ihn auf den Windowsordner gesetzt, sodass der Open Dialog gleich wieder erscheint
                gStatus = "frmMain.CheckDBPath SaveSetting"
                ' On success, strDB and the saved DBPath always point at the copy in
                ' Personal\BrabeTro, whichever branch above ran.
                strDB = Path.Combine(mystrPath, DBFile)
                SaveSetting("PhotoPrinter", "Settings", "DBPath", strDB)
                DBPath = mystrPath
            Else
                SaveSetting("PhotoPrinter", "Settings", "DBPath", strDB)
            End If
            GoTo Finish

Jump:
            If MsgBox(ClsGlobal.GetLang("CopyReallyNotToPersonal", "Möchten Sie die Datenbank wirklich nicht in den Ordner Eigene Dateien kopieren?" & vbCrLf & "Die Daten werden dann bei einem Update unter Umständen gelöscht!", Me), vbYesNo) = vbNo Then
                GoTo Test
            End If

Finish:
            ' DatabaseCopied is set to True after a copy, a failed copy and a confirmed refusal
            ' alike, so the folder check above does not repeat unless DBErr or -tp applies.
            SaveSetting("PhotoPrinter", "Settings", "DatabaseCopied", CStr(True))
        Else
            ' The saved value may be a full file path (as stored by the copy branch and
            ' SelectDatabase) or a folder (the default argument). Example: an existing
            ' "D:\Data\x.sqlite" is used directly, while "D:\Data" becomes "D:\Data" combined with
            ' DBFile.
            DBPath = GetSetting("PhotoPrinter", "Settings", "DBPath", DBPath, "")
            If Not File.Exists(DBPath) Then
                strDB = Path.Combine(DBPath, DBFile)
            Else
                strDB = DBPath
            End If
            If Not File.Exists(strDB) Then
                ' Still missing, so the user picks a file in a dialog titled "not found" and the
                ' choice is saved. On cancel, the dialog's FileName is returned as is and nothing
                ' is saved.
                strDB = SelectDatabase(DBPath, True, True)
            End If

        End If
        gStatus = "frmMain.CheckDBPath Finished"
        Return strDB

    End Function

#Region "Database"

    ''' <summary>
    ''' File Dialog to let the User choose a Database file
    ''' </summary>
    Friend Function SelectDatabase(ByRef DBPath As String, Optional ByVal blnNotFound As Boolean = False, Optional ByVal blnSave As Boolean = True) As String

        ' CheckFileExists restricts a confirmed choice to an existing file. On OK, the DBFile
        ' member gets the file name and the ByRef DBPath gets its folder. When blnSave is set, the
        ' full file name is saved as DBPath, which is the form CheckDBPath tests with File.Exists.
        ' On cancel, DBPath, DBFile and the stored setting are left unchanged.
        Dim strDB As String
        Using ofd As New OpenFileDialog
            ofd.DefaultExt = "sqlite"
            ofd.CheckFileExists = True
            ofd.Filter = GetLang("OpenDatabaseFilter", "SQLITE-Dateien (*.sqlite)|*.sqlite", Me)
            If blnNotFound Then
                ofd.Title = GetLang("DatabaseNotFound", "Die Datenbank wurde nicht gefunden! Bitte wählen Sie eine Datenbank aus!", Me)
            End If
            If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
                strDB = ofd.FileName
                DBFile = Path.GetFileName(ofd.FileName)
                DBPath = Path.GetDirectoryName(strDB)
                gStatus = "frmMain.SelectDatabase SaveSetting"
                If blnSave Then SaveSetting("PhotoPrinter", "Settings", "DBPath", ofd.FileName)
            End If

            ' The dialog's FileName is returned whether or not OK was pressed; callers cannot tell
            ' a cancel from the return value alone unless they compare it.
            SelectDatabase = ofd.FileName
        End Using
    End Function

#End Region


End Class
