' Manages the main form's "open with" program menus, batch auto-rotation of selected images,
' deletion of favorites and favorite folders, and opening of the SQLite database at startup.
' Programs the user picks are stored as settings under PhotoPrinter/RegApps and mirrored into both
' this form's and the viewer's Open With menus. A right-click marks one program as the auto-start
' default, held in _OpenWithDefaultApp and _OpenWithAutoMenu. A left-click launches the program
' only if MouseDown has already recorded the event, so MouseDown must run before Click. InitData
' resolves the database file, builds the dsPP data set and wires it into the tree and list views;
' on failure the user may switch the database off, which removes the data tree pane and disables
' the database menus.
Imports clsPPData
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsGrafics
Imports System.Data.SQLite
Imports PictureListView
Imports System.IO
Imports prjFTP
Imports clsFolderTreeview
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

#Region "Fields"

    ''' <summary>
    ''' When True, the non-virtual loop in mnuAutoRotate_Click stops after the current image and
    ''' resets this flag to False.
    ''' </summary>
    Private _blnESC As Boolean
    ''' <summary>
    ''' Path of the template database; InitData copies it to WorkingDB when the working file does
    ''' not exist yet.
    ''' </summary>
    Friend EmptyDB As String
    Friend WorkingDB As String
    ''' <summary>
    ''' File-name part of the database path, filled by CheckDBPathOrFile and CheckDBPath during
    ''' InitData.
    ''' </summary>
    Friend DBFile As String
    ''' <summary>
    ''' Program path (the menu item's Tag) of the item checked as auto-start default; empty when no
    ''' item is checked.
    ''' </summary>
    Private _OpenWithDefaultApp As String
    Private _OpenWithAutoMenu As String
    ''' <summary>
    ''' Passed, together with _InitialTVDataPath, to clsTVData.LoadData when InitData loads the
    ''' tree.
    ''' </summary>
    Private _InitialPCatID As Long
    Private _InitialTVDataPath As String
    ''' <summary>
    ''' Current data set; InitData disposes the previous one before replacing it, and disposes and
    ''' clears it when the database is switched off.
    ''' </summary>
    Public DBPP As dsPP

#End Region


    Friend Sub mnuOpenWithApp_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Acts only on a left button recorded by MouseDown, so a right-click, which toggles the
        ' default program, does not also launch it.
        If Not _lastMouseEvent Is Nothing AndAlso _lastMouseEvent.Button = Windows.Forms.MouseButtons.Left Then
            Dim ToollItem As ToolStripItem = sender
            Dim strApp As String = ToollItem.Tag
            If Not Listview.SelLVItem Is Nothing Then
                Try
                    Me.Cursor = Cursors.WaitCursor
                    ' sender's owner is the Open With item; the strip that contains it is hidden
                    ' before the program starts.
                    CType(CType(sender, ToolStripMenuItem).OwnerItem, ToolStripMenuItem).GetCurrentParent.Hide()
                    Dim Proc As Process
                    ' The list item's Name is used as the image file path, so an image that was
                    ' never saved has no file to open.
                    If File.Exists(Listview.SelLVItem.Name) Then
                        If File.Exists(strApp) Then
                            ' The path is wrapped in quotes so that a path containing spaces
                            ' reaches the program as a single argument.
                            Proc = Process.Start(strApp, """" & Listview.SelLVItem.Name & """")
                        Else
                            MessageBox.Show(GetLang("AppDoesNotExist", "Die Anwendung existiert nicht!", Me), "AppDoesNotExist", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        MessageBox.Show(GetLang("PleaseSaveFileBefore", "Bitte speichern Sie erst das Bild!", Me), "Please save", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    Me.Cursor = Cursors.Default
                End Try
            End If
        End If
    End Sub

    Friend Sub mnuOpenWithAppDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' sender is the "delete" entry, so its owner is the program's item, whose Name is both the
        ' settings key and the key shared by the items in both menus.
        Dim AppMenu As ToolStripMenuItem = CType(CType(sender, ToolStripItem).OwnerItem, ToolStripMenuItem)
        Dim strAppKey As String = AppMenu.Name
        If AppMenu.Checked Then
            ' A checked item is the current auto-start default, so the auto-start handler of
            ' whichever form owns that menu runs first.
            If AppMenu.OwnerItem Is _frmViewer.mnuOpenWith Then _frmViewer.mnuOpenWithAutoStart_Click(sender, e) Else mnuOpenWithAutoStart_Click(sender, e)
        End If
        DeleteSetting("PhotoPrinter", "RegApps", strAppKey)
        mnuOpenWith.DropDownItems.RemoveByKey(strAppKey)
        ' Both forms' items were created with the same key, so removing by key clears the entry
        ' from both menus.
        _frmViewer.mnuOpenWith.DropDownItems.RemoveByKey(strAppKey)
    End Sub

    Friend Sub mnuOpenWithApp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim AppMenu As ToolStripMenuItem = sender
        ' Every mouse-down is stored so that mnuOpenWithApp_Click can tell which button started
        ' the click.
        _lastMouseEvent = e
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If Not AppMenu.Checked Then
                ' Other items are cleared only when this item is about to become checked, so at
                ' most one program is the default at a time.
                SetOpenWithMenuItemsUnchecked()
            End If
            ' Xor True flips the check state: a second right-click on the default item unchecks it
            ' and clears both default fields.
            AppMenu.Checked = AppMenu.Checked Xor True
            If AppMenu.Checked Then
                _OpenWithDefaultApp = AppMenu.Tag
                _OpenWithAutoMenu = AppMenu.Name
            Else
                _OpenWithDefaultApp = ""
                _OpenWithAutoMenu = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a program and adds it as an "open with" entry. Its item name is the
    ''' settings key under PhotoPrinter/RegApps, which InitRegApps reads back at the next start.
    ''' </summary>
    Friend Sub mnuAddApplication_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddApplication.Click
        cdlg1.FileName = ""
        cdlg1.Filter = GetLang("AppFilter", "Programme (*.exe)|*.exe|Alle Dateien (*.*)|*.*", Me)
        If cdlg1.ShowDialog(Me) = DialogResult.OK Then
            ' InitRegApps reads keys back as XML element names, so the key starts with letters;
            ' the tick count makes it differ from earlier keys.
            Dim strAppKey As String = "mnuOpenWithApp" & Now.Ticks
            AddOpenWithApp(strAppKey, cdlg1.FileName)
            SaveSetting("PhotoPrinter", "RegApps", strAppKey, cdlg1.FileName)
        End If
    End Sub

    Private Sub InitRegApps()
        Dim doc As New Xml.XmlDocument
        ' With no settings file or no RegApps section, nothing is added and the menus keep only
        ' their fixed items.
        If Not File.Exists(gPhotoPrinterSettingsPath) Then Exit Sub
        doc.Load(gPhotoPrinterSettingsPath)
        Dim section As Xml.XmlNode = doc.SelectSingleNode("root/PhotoPrinter/RegApps")
        If section Is Nothing Then Exit Sub
        For Each app As Xml.XmlNode In section.ChildNodes
            ' Each child element's name is the menu key and its text is the program path.
            AddOpenWithApp(app.Name, app.InnerText)
        Next
    End Sub

    ''' <summary>
    ''' Adds the program under the same key to this form's and the viewer's Open With menus, each
    ''' with an auto-start and a delete entry.
    ''' </summary>
    Private Sub AddOpenWithApp(ByVal strAppKey As String, ByVal strApp As String)
        ' The menu shows the program's file name without extension, e.g. "C:\Tools\edit.exe"
        ' appears as "edit".
        Dim mnu As New ToolStripMenuItem(Path.GetFileNameWithoutExtension(strApp))
        mnu.Name = strAppKey
        mnu.Tag = strApp
        AddHandler mnu.Click, AddressOf mnuOpenWithApp_Click
        AddHandler mnu.MouseDown, AddressOf mnuOpenWithApp_MouseDown
        mnu.DropDownItems.Add(mnuOpenWithDefaultAutoStart.Text, Nothing, AddressOf mnuOpenWithAutoStart_Click)
        mnu.DropDownItems.Add(GetLang("Delete", "löschen", Me), Nothing, AddressOf mnuOpenWithAppDelete_Click)
        mnuOpenWith.DropDownItems.Add(mnu)

        Dim mnuV As New ToolStripMenuItem(mnu.Text)
        mnuV.Name = strAppKey
        mnuV.Tag = strApp
        AddHandler mnuV.Click, AddressOf mnuOpenWithApp_Click
        ' MouseDown and auto-start go to the viewer's own handlers, so the viewer keeps its own
        ' default; Click and delete use this form's handlers for both menus.
        AddHandler mnuV.MouseDown, AddressOf _frmViewer.mnuOpenWithApp_MouseDown
        mnuV.DropDownItems.Add(mnuOpenWithDefaultAutoStart.Text, Nothing, AddressOf _frmViewer.mnuOpenWithAutoStart_Click)
        mnuV.DropDownItems.Add(GetLang("Delete", "löschen", Me), Nothing, AddressOf mnuOpenWithAppDelete_Click)
        _frmViewer.mnuOpenWith.DropDownItems.Add(mnuV)
    End Sub

    Friend Sub mnuAutoRotate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAutoRotate.Click
        Dim lstLVItem As Windows.Forms.ListViewItem
        Dim MyStatus As String
        Me.Cursor = Cursors.WaitCursor
        Listview.StatusProgressbar.Minimum = 0
        ' In virtual mode the progress range comes from ColSelected; the non-virtual branch below
        ' resets it to SelectedItems.Count.
        Listview.StatusProgressbar.Maximum = Listview.ColSelected.Count
        Listview.StatusProgressbar.Value = 0
        Listview.StatusProgressbar.Visible = True
        If Listview.VirtualMode Then
            For Each lstLVItem In Listview.ColSelected
                ' ColSelected may hold items that are no longer selected; those are skipped and do
                ' not advance the progress bar.
                If lstLVItem.Selected Then
                    MyStatus = GetLang("AutoRotate", "Automatisches Drehen", Me) & " " & lstLVItem.Name
                    SetStatusLabel(MyStatus)
                    Try
                        ' Each call gets the item's file name plus the list view's currently
                        ' selected item and image path; the last argument is Nothing.
                        AutoRotate(lstLVItem.Name, Listview.SelLVItem, Listview.SelImagePath, Nothing)
                        Listview.StatusProgressbar.Value += 1
                        ' DoEvents lets queued window messages run between images so the form
                        ' repaints during a long batch.
                        DoEvents()
                    Catch ex As Exception
                        MsgBox(MakeErrText(ex))
                    End Try
                End If
            Next
        Else
            Listview.StatusProgressbar.Minimum = 0
            Listview.StatusProgressbar.Maximum = Listview.SelectedItems.Count
            Listview.StatusProgressbar.Value = 0
            Listview.StatusProgressbar.Visible = True
            For Each lstLVItem In Listview.SelectedItems
                If lstLVItem.Selected Then
                    MyStatus = GetLang("AutoRotate", "Automatisches Drehen", Me) & " " & lstLVItem.Name
                    SetStatusLabel(MyStatus)
                    Try
                        AutoRotate(lstLVItem.Name, Listview.SelLVItem, Listview.SelImagePath, Nothing)
                        DoEvents()
                        Listview.StatusProgressbar.Value += 1
                        ' Only this branch checks _blnESC; the virtual-mode loop always runs
                        ' through all selected items.
                        If _blnESC Then
                            _blnESC = False
                            Exit For
                        End If
                    Catch ex As Exception
                        MsgBox(MakeErrText(ex))
                    End Try
                End If
            Next
        End If
        Listview.StatusProgressbar.Visible = False
        colstrLVItemNotUpdate.Clear()
        Me.Cursor = Cursors.Default
    End Sub

    Friend Sub FavDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim mnuItem As ToolStripItem = CType(sender, ToolStripMenuItem)
        ' The Tag type selects the branch: a single favorite or a favorites folder; any other Tag
        ' throws.
        If TypeOf mnuItem.Tag Is FavoritesProps Then
            Dim FavProp As FavoritesProps = mnuItem.Tag
            Dim FavRow As dsPP.FavoritesRow = FavProp.FavRow

            ' A detached cached row is looked up again by ID, and the result is stored back into
            ' the props for later clicks.
            If FavRow.RowState = DataRowState.Detached Then
                FavRow = clsTVData.DBPP.Favorites.FindByID(FavProp.FavID)
                FavProp.FavRow = FavRow
            End If
            If FavRow Is Nothing Then
                MessageBox.Show(GetLang("FavoritesProps.FavRowNotFound", "Der Favorit wurde nicht gefunden!" & vbCrLf & _
                                "Bitte aktualisieren Sie die Datenbank!", Me), "Favorite not found!", MessageBoxButtons.OK, _
                                MessageBoxIcon.Information)
                Exit Sub
            End If
            ' The menu entry is removed before Delete, because a deleted DataRow no longer lets
            ' its File value be read.
            CType(mnuItem.OwnerItem.OwnerItem, ToolStripMenuItem).DropDownItems.RemoveByKey("mnuFavItem" & FavRow.File)
            FavRow.Delete()
            ' Only the one deleted row is written, with no transaction.
            clsTVData.DBPP.UpdateDTFavorites(Nothing, New dsPP.FavoritesRow() {FavRow})


        ElseIf TypeOf mnuItem.Tag Is FavFolderProps Then
            Dim FavFolderProp As FavFolderProps = mnuItem.Tag
            Dim FavFolderRow As dsPP.FavFolderRow

            If FavFolderProp.FavFolderRow.RowState = DataRowState.Detached Then
                FavFolderProp.FavFolderRow = clsTVData.DBPP.FavFolder.FindByID(FavFolderProp.FavFolderID)
            End If

            If FavFolderProp.FavFolderRow Is Nothing Then

                MessageBox.Show(GetLang("FavFolderProps.FavFolderRowNotFound", "Der Favoritenordner wurde nicht gefunden!" & vbCrLf & _
                                "Bitte aktualisieren Sie die Datenbank!", Me), "FavFolder not found!", MessageBoxButtons.OK, _
                                MessageBoxIcon.Information)
                Exit Sub
            Else
                FavFolderRow = FavFolderProp.FavFolderRow
            End If

            ' As above, the key is built from the row's ID before the row is marked deleted.
            CType(mnuItem.OwnerItem.OwnerItem, ToolStripMenuItem).DropDownItems.RemoveByKey("FavFldrFavFolder" & FavFolderRow.ID)

            Dim CloseDB As Boolean
            ' The connection is opened here only if it was closed, and the Finally block closes it
            ' only in that case, leaving a caller's open connection as it was.
            If DBPP.ConPP.State = ConnectionState.Closed Then
                DBPP.ConPP.Open()
                CloseDB = True
            End If

            ' Favorites and the folder table are written in one transaction; any failure rolls
            ' back both and only shows the error.
            Dim TranPP As SQLiteTransaction = DBPP.ConPP.BeginTransaction
            Try
                FavFolderRow.Delete()
                clsTVData.DBPP.UpdateDTFavorites(TranPP, Nothing)
                DBPP.UpdateDTFavFolder(TranPP, Nothing)
                TranPP.Commit()
            Catch ex As Exception
                TranPP.Rollback()
                MsgBox(MakeErrText(ex))
            Finally
                If CloseDB Then
                    DBPP.ConPP.Close()
                End If
                If Not TranPP Is Nothing Then
                    TranPP.Dispose()
                End If
            End Try
        Else
            Throw New ApplicationException("Wrong FavTag !")
        End If
    End Sub

    Private Sub InitData(Optional ByVal dsPP As dsPP = Nothing)
        gStatus = "frmMain.InitDataStart"
        If Not gNoDB Then
            Dim blnEmptyDB As Boolean
            Try
                ' When a data set is passed in, path resolution is skipped and that data set is
                ' adopted directly.
                If dsPP Is Nothing Then
                    Dim DBPath As String
                    gStatus = "frmMain.InitData Create new dspp"
                    EmptyDB = IO.Path.Combine(IO.Path.Combine(My.Application.Info.DirectoryPath, "Database"), "PPSqliteEmpty.sqlite")
                    WorkingDB = IO.Path.Combine(IO.Path.Combine(My.Application.Info.DirectoryPath, "Database"), "PPSqlite.sqlite")
                    If IO.File.Exists(EmptyDB) Then
                        If Not IO.File.Exists(WorkingDB) Then
                            Try
                                gStatus = "frmMain.InitData Copy To working DB"
                                ' A failed copy is ignored; a missing file is reported by the path
                                ' check in the loop below.
                                IO.File.Copy(EmptyDB, WorkingDB)
                            Catch
                            End Try
                        End If
                    Else
                        Throw New ApplicationException("Empty DB is missing!")
                    End If
                    ' Repeats until a dsPP is constructed; an SQLiteException sets blnEmptyDB,
                    ' which the next pass hands to CheckDBPath, and any other exception leaves
                    ' through the outer Catch.
                    Do
                        ' The setting may hold a folder or a full file path; by default it is the
                        ' Database folder under the application directory.
                        DBPath = GetSetting("PhotoPrinter", "Settings", "DBPath", IO.Path.Combine(My.Application.Info.DirectoryPath, "Database"))

                        gStatus = "frmMain.InitData CheckDBPath: " & DBPath
                        CheckDBPathOrFile(DBPath, DBPath, DBFile)

                        ' CheckDBPath may return a folder or a file path, so the result is split
                        ' again.
                        DBPath = CheckDBPath(DBPath, DBFile, blnEmptyDB)
                        CheckDBPathOrFile(DBPath, DBPath, DBFile)

                        If IO.File.Exists(IO.Path.Combine(DBPath, DBFile)) Then
                            gStatus = "frmMain.InitData Create NEW dspp"
                            Try
                                dsPP = New dsPP(IO.Path.Combine(DBPath, DBFile), clsTVData, Listview)
                                Exit Do
                            Catch ex As SQLiteException
                                If gDebug Then
                                    MsgBox(ex.Message & " " & ex.ErrorCode)
                                End If
                                blnEmptyDB = True
                            End Try
                        Else
                            Throw New ApplicationException("Database " & IO.Path.Combine(DBPath, "PPSqlite.sqlite") & " does not exist!")
                        End If
                    Loop


                    ' The full file path is stored, so the next start splits it through the
                    ' ".sqlite" test in CheckDBPathOrFile.
                    SaveSetting("PhotoPrinter", "Settings", "DBPath", IO.Path.Combine(DBPath, DBFile))

                End If
                If Not DBPP Is Nothing Then
                    DBPP.Dispose()
                End If
                DBPP = dsPP


                gStatus = "frmMain.InitData Create Adapters"
                DBPP.FilldsPPT()
                clsTVData.Application = My.Application
                Listview.Application = My.Application
                Listview.tvData = clsTVData
                clsTVData.DBPP = dsPP
                clsTVData.ShowNodeToolTips = True

                gStatus = "frmMain.InitData Load Data"
                clsTVData.LoadData(Listview, _InitialPCatID, _InitialTVDataPath, "", False, False, False, False, False)

                clsTVData.EditMenu = EditToolStripMenuItem
                Listview.EditMenuData = EditToolStripMenuItem
                CType(Listview, prjFTP.clsPictureFTPListview).EditMenuFTP = EditToolStripMenuItem
                CType(clsTV, clsFolderTreeview.ClsFolderTreeview).EditMenu = EditToolStripMenuItem

                DBPP = dsPP

                gStatus = "frmMain.InitData Writing Test Cat"
                ' A category is added, deleted and written back to prove the database is writable;
                ' a failure reaches the Catch, which offers to switch the database off.
                Dim TestCat As dsPP.CategoriesRow = DBPP.AddCategory("TestKKZYX", False, "Test", False, False)
                TestCat.Delete()
                DBPP.UpdateDTCat(TestCat, True)

            Catch Ex As Exception
                MessageBox.Show(Ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                gLog.WriteException(Ex, Diagnostics.TraceEventType.Error, MakeErrText(Ex, "frmMain.InitData"))
                If MessageBox.Show(GetLang("ErrorOpeningDB", "Fehler beim Öffnen der Datenbank!" & vbCrLf & _
                        "Möchten Sie die Datenbank ausschalten?", Me), "CloseDB", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                    ' Saving gNoDB keeps the database off on later starts as well.
                    gNoDB = True
                    ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "gNoDB", True)
                End If

            End Try
        End If
        ' Also runs when gNoDB was already set before this call, so the layout is reduced even if
        ' no database was ever opened.
        If gNoDB Then
            mnuDataBase.Checked = False
            If Not DBPP Is Nothing Then
                DBPP.Dispose()
                DBPP = Nothing
                dsPP = Nothing
            End If

            ' clsTV is moved out of the inner split container and the container itself is removed,
            ' so the data tree pane no longer appears.
            SplitContainer1.Panel1.Controls.Remove(clsTV)
            SplitContainer.Panel1.Controls.Remove(SplitContainer1)
            SplitContainer.Panel1.Controls.Add(clsTV)
            mnuNewDB.Enabled = False
            mnuOpenDatabase.Enabled = False
            mnuImportDatabase.Enabled = False
            clsTVData.Dispose()
        End If
    End Sub

    Private Sub CheckDBPathOrFile(ByVal DBPathOrFile As String, ByRef DBPath As String, ByRef DBFile As String)
        ' A path that exists as a file, or that contains ".sqlite" anywhere (case-insensitive), is
        ' split; e.g. "D:\Photos\PP.sqlite" gives DBPath "D:\Photos" and DBFile "PP.sqlite".
        If IO.File.Exists(DBPathOrFile) OrElse DBPathOrFile.IndexOf(".sqlite", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
            ' The split uses DBPath, not DBPathOrFile; every caller shown passes the same string
            ' for both.
            DBFile = IO.Path.GetFileName(DBPath)
            DBPath = IO.Path.GetDirectoryName(DBPath)
        Else
            ' Any other value is treated as a folder, which keeps DBPath unchanged and uses the
            ' default file name.
            DBFile = "PPSqlite.sqlite"
        End If
    End Sub

End Class
