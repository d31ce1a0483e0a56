' Manages the main form's "open with" application menu, batch auto-rotation, deletion of favorites
' and favorite folders, and opening of the SQLite database. For the app menu,
' mnuOpenWithApp_MouseDown stores every mouse press in _lastMouseEvent, and the Click handler then
' acts only on left presses; right presses mark one entry as the default app. InitData finds the
' database folder or file from settings, copies an empty template if needed, and builds a dsPP. It
' then connects the tree and list controls to it and writes a test row. If that fails, the user
' may switch the database off, and the layout drops the data tree.
Option Explicit On
Option Strict Off

Imports LibBrabeTro
Imports PictureListView.ucPictureListview
Imports clsFolderTreeview

Imports prjFTP
Imports clsFTPData
Imports clsPPData

Imports System.IO
Imports System.Data.SQLite

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' Starts the application whose path is in the clicked item's Tag, passing the selected list
    ''' item's Name, a file path, as its argument.
    ''' </summary>
    Friend Sub mnuOpenWithApp_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim NewAppPath As String
        Dim Item As ToolStripItem

        ' MouseDown fires before Click and records the button; a right press is used for marking
        ' the default app, so it must not also launch the app.
        If (_lastMouseEvent Is Nothing OrElse
            _lastMouseEvent.Button <> Windows.Forms.MouseButtons.Left) Then
            Exit Sub
        End If

        Item = CType(sender, ToolStripItem)
        NewAppPath = CStr(Item.Tag)
        If Listview.SelLVItem Is Nothing Then Exit Sub

        Try
            Dim objProcess As Process
            Me.Cursor = Cursors.WaitCursor
            ' The sender's owner is the app's submenu item, and its parent strip is hidden so the
            ' menu closes before the external program opens.
            CType(CType(sender, ToolStripMenuItem).OwnerItem, ToolStripMenuItem).GetCurrentParent.Hide()
            ' A selected image that does not yet exist as a file cannot be handed to another
            ' program, so the user is asked to save it first.
            If IO.File.Exists(Listview.SelLVItem.Name) Then
                If IO.File.Exists(NewAppPath) Then
                    ' The quotes keep a path with spaces as one argument, e.g. C:\My Pics\a.jpg
                    ' becomes "C:\My Pics\a.jpg".
                    objProcess = Process.Start(NewAppPath, """" & Listview.SelLVItem.Name & """")
                Else
                    MessageBox.Show(LibBrabeTro.ClsGlobal.GetLang("AppDoesNotExist",
                                                                        "Die Anwendung existiert nicht!", Me),
                                    "AppDoesNotExist", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                MessageBox.Show(LibBrabeTro.ClsGlobal.GetLang("PleaseSaveFileBefore",
                                                                     "Bitte speichern Sie erst das Bild!", Me),
                                "Please save", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' The sender is the Delete entry under an app's menu item, so its OwnerItem is that app item,
    ''' whose Name keys the stored setting and both menus.
    ''' </summary>
    Friend Sub mnuOpenWithAppDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim DelMenu As ToolStripMenuItem

        DelMenu = CType(CType(sender, ToolStripItem).OwnerItem, ToolStripMenuItem)

        Dim name As String = DelMenu.Name
        ' If the app being removed is the checked default, mnuOpenWithAutoStart_Click is called
        ' with the same arguments before the entry disappears.
        If DelMenu.Checked Then
            mnuOpenWithAutoStart_Click(sender, e)
        End If
        LibBrabeTro.ClsGlobal.DeleteSetting("PhotoPrinter", "RegApps", name)
        mnuOpenWith.DropDownItems.RemoveByKey(name)
        ' The viewer form carries its own copy of the Open With menu under the same keys, so both
        ' are cleared to stay in step.
        _frmViewer.mnuOpenWith.DropDownItems.RemoveByKey(name)
    End Sub

    ''' <summary>
    ''' Records the press for mnuOpenWithApp_Click on every button; only a right press toggles this
    ''' entry as the default app.
    ''' </summary>
    Friend Sub mnuOpenWithApp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim MenuItem As ToolStripMenuItem
        Dim mark As Boolean = True

        MenuItem = CType(sender, ToolStripMenuItem)
        _lastMouseEvent = e

        If e.Button <> Windows.Forms.MouseButtons.Right Then
            Exit Sub
        End If

        ' Unchecking all others before checking this one keeps at most one default; right-clicking
        ' the already checked entry skips this and just unchecks it.
        If MenuItem.Checked = False Then
            SetOpenWithMenuItemsUnchecked()
        End If

        ' Xor True flips the state: False becomes True, True becomes False.
        MenuItem.Checked = MenuItem.Checked Xor mark

        ' A checked entry becomes the default through its Tag (app path) and Name; unchecking
        ' clears both to empty strings.
        If MenuItem.Checked = True Then
            _OpenWithDefaultApp = CStr(MenuItem.Tag)
            _OpenWithAutoMenu = MenuItem.Name
        Else
            _OpenWithDefaultApp = ""
            _OpenWithAutoMenu = ""
        End If
    End Sub

    ''' <summary>
    ''' Auto-rotates each selected image with clsGrafics.AutoRotate, showing progress against the
    ''' selection count; virtual mode reads the selection from Listview.ColSelected, otherwise from
    ''' SelectedItems.
    ''' </summary>
    Friend Sub mnuAutoRotate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAutoRotate.Click
        Me.Cursor = Cursors.WaitCursor
        Listview.StatusProgressbar.Minimum = 0
        Listview.StatusProgressbar.Maximum = Listview.ColSelected.Count
        Listview.StatusProgressbar.Value = 0
        Listview.StatusProgressbar.Visible = True
        If Listview.VirtualMode Then
            For Each item As ListViewItem In Listview.ColSelected
                ' Unselected entries are skipped but were counted in Maximum, so the bar may stop
                ' short of full.
                If Not item.Selected Then Continue For
                SetStatusLabel(GetLang("AutoRotate", "Automatisches Drehen", Me) & " " & item.Name)
                Try
                    LibBrabeTro.clsGrafics.AutoRotate(item.Name, Listview.SelLVItem, Listview.SelImagePath)
                    Listview.StatusProgressbar.Value += 1
                    ' DoEvents lets the form repaint the status label and progress bar between
                    ' images.
                    DoEvents()
                Catch ex As Exception
                    MsgBox(LibBrabeTro.clsErrorHandling.MakeErrText(ex))
                End Try
            Next
        Else
            Listview.StatusProgressbar.Minimum = 0
            Listview.StatusProgressbar.Maximum = Listview.SelectedItems.Count
            Listview.StatusProgressbar.Value = 0
            Listview.StatusProgressbar.Visible = True
            For Each item As ListViewItem In Listview.SelectedItems
                If Not item.Selected Then Continue For
                SetStatusLabel(GetLang("AutoRotate", "Automatisches Drehen", Me) & " " & item.Name)
                Try
                    LibBrabeTro.clsGrafics.AutoRotate(item.Name, Listview.SelLVItem, Listview.SelImagePath)
                    DoEvents()
                    Listview.StatusProgressbar.Value += 1
                    ' Only this branch checks _blnESC; it is cleared before leaving so the next
                    ' run does not stop at once.
                    If _blnESC Then
                        _blnESC = False
                        Exit For
                    End If
                Catch ex As Exception
                    MsgBox(LibBrabeTro.clsErrorHandling.MakeErrText(ex))
                End Try
            Next
        End If
        Listview.StatusProgressbar.Visible = False
        ' Runs after either branch, once all images are done or the loop was cancelled.
        ClsGlobal.colstrLVItemNotUpdate.Clear()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Deletes the favorite or favorite folder held in the clicked Delete item's Tag, removing its
    ''' menu entry and its database row; any other Tag type throws.
    ''' </summary>
    Friend Sub FavDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim FavRow As dsPP.FavoritesRow
        Dim Tag As Object
        Dim MenuDelete As ToolStripItem

        MenuDelete = CType(sender, ToolStripMenuItem)
        Tag = MenuDelete.Tag
        If TypeOf Tag Is FavoritesProps Then
            With CType(Tag, FavoritesProps)
                FavRow = .FavRow
                ' A detached row is no longer part of the Favorites table, so it is looked up
                ' again by FavID and cached back into the Tag.
                If FavRow.RowState = DataRowState.Detached Then
                    FavRow = clsTVData.DBPP.Favorites.FindByID(.FavID)
                    .FavRow = FavRow
                End If
                If FavRow Is Nothing Then
                    MessageBox.Show(LibBrabeTro.ClsGlobal.GetLang("FavoritesProps.FavRowNotFound",
                                                                        "Der Favorit wurde nicht gefunden!" &
                                                                             vbCrLf &
                                                                             "Bitte aktualisieren Sie die Datenbank!",
                                                                            Me),
                                    "Favorite not found!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                ' The Delete item's owner is the favorite entry and that entry's owner is the menu
                ' listing it; the key is "mnuFavItem" plus the row's File.
                CType(MenuDelete.OwnerItem.OwnerItem, ToolStripMenuItem).DropDownItems.RemoveByKey("mnuFavItem" & FavRow.File)
                FavRow.Delete()
                ' Nothing is passed as the transaction, so this single deleted row is written
                ' without one.
                clsTVData.DBPP.UpdateDTFavorites(Nothing, {FavRow}, True)
            End With
        ElseIf TypeOf Tag Is FavFolderProps Then
            With CType(Tag, FavFolderProps)
                If .FavFolderRow.RowState = DataRowState.Detached Then
                    .FavFolderRow = clsTVData.DBPP.FavFolder.FindByID(.FavFolderID)
                End If
                If .FavFolderRow Is Nothing Then
                    MessageBox.Show(LibBrabeTro.ClsGlobal.GetLang("FavFolderProps.FavFolderRowNotFound",
                                                                        "Der Favoritenordner wurde nicht gefunden!" &
                                                                             vbCrLf &
                                                                             "Bitte aktualisieren Sie die Datenbank!",
                                                                            Me),
                                    "FavFolder not found!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                With .FavFolderRow
                    CType(MenuDelete.OwnerItem.OwnerItem, ToolStripMenuItem).DropDownItems.RemoveByKey("FavFldrFavFolder" & CStr(.ID))
                    Dim WasClosed As Boolean
                    ' The connection is opened only if it was closed, and closed in Finally only
                    ' in that case, so a connection already open is left as found.
                    If DBPP.ConPP.State = ConnectionState.Closed Then
                        DBPP.ConPP.Open()
                        WasClosed = True
                    End If
                    ' The folder delete and the updates of Favorites and then FavFolder share one
                    ' transaction; any exception rolls all of them back and shows the error.
                    Using sqlTrans As SQLiteTransaction = DBPP.ConPP.BeginTransaction
                        Try
                            .Delete()
                            clsTVData.DBPP.UpdateDTFavorites(sqlTrans, Nothing, True)
                            DBPP.UpdateDTFavFolder(sqlTrans, Nothing, True)
                            sqlTrans.Commit()
                        Catch ex As Exception
                            sqlTrans.Rollback()
                            MsgBox(LibBrabeTro.clsErrorHandling.MakeErrText(ex))
                        Finally
                            If WasClosed Then DBPP.ConPP.Close()
                        End Try
                    End Using
                End With
            End With
        Else
            Throw New ApplicationException("Wrong FavTag !")
        End If
    End Sub

    ''' <summary>
    ''' Builds a dsPP when none is passed, or takes the given one, then wires it to the tree and
    ''' list controls; with gNoDB set, or set here after an error, it removes the data tree from the
    ''' layout.
    ''' </summary>
    Private Sub InitData(Optional ByVal dsPP As dsPP = Nothing)
        Dim WasError As Boolean

        gStatus = "frmMain.InitDataStart"
        If gNoDB = False Then
            Dim DBPath As String

            'Asume first Start
            Dim CatRowTest As dsPP.CategoriesRow

            Try
                If dsPP Is Nothing Then
                    gStatus = "frmMain.InitData Create new dspp"
                    ' The empty template and the working copy both live in the Database folder
                    ' under the application directory.
                    EmptyDB = Path.Combine(Path.Combine(My.Application.Info.DirectoryPath, "Database"),
                                                        "PPSqliteEmpty.sqlite")
                    WorkingDB = Path.Combine(Path.Combine(My.Application.Info.DirectoryPath, "Database"),
                                                        "PPSqlite.sqlite")
                    If File.Exists(EmptyDB) Then
                        If Not File.Exists(WorkingDB) Then
                            Try
                                gStatus = "frmMain.InitData Copy To working DB"
                                ' The template is copied only when no working DB exists, and a
                                ' failed copy is ignored; whether the database opens is decided
                                ' below.
                                File.Copy(EmptyDB, WorkingDB, False)
                            Catch
                            End Try
                        End If
                    Else
                        Throw New ApplicationException("Empty DB is missing!")
                    End If

                    ' Repeats until a dsPP is built; a SQLiteException sets WasError, which goes
                    ' into CheckDBPath on the next pass, while other exceptions leave through the
                    ' outer Catch.
                    Do
                        DBPath = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "DBPath",
                                                      Path.Combine(My.Application.Info.DirectoryPath, "Database"), "")

                        gStatus = "frmMain.InitData CheckDBPath: " & DBPath
                        'Test if in DB Folder is more than one DB file 
                        'And choose save (Don't overwrite) settings
                        CheckDBPathOrFile(DBPath, DBPath, DBFile)
                        DBPath = CheckDBPath(DBPath, DBFile, WasError)
                        CheckDBPathOrFile(DBPath, DBPath, DBFile)
                        'Test if DB file exists
                        If File.Exists(Path.Combine(DBPath, DBFile)) Then
                            gStatus = "frmMain.InitData Create NEW dspp"
                            Try
                                dsPP = New dsPP(Path.Combine(DBPath, DBFile), clsTVData, Listview)
                                Exit Do
                            Catch sqlEx As SQLiteException
                                If gDebug Then MsgBox(sqlEx.Message & " " & CStr(sqlEx.ErrorCode))
                                WasError = True
                            End Try
                        Else
                            Throw New ApplicationException("Database " & Path.Combine(DBPath, "PPSqlite.sqlite") &
                                                           " does not exist!")
                        End If
                    Loop
                    ' The full file path is stored, so the next start takes the file branch of
                    ' CheckDBPathOrFile.
                    ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "DBPath", Path.Combine(DBPath, DBFile))
                End If

                ' The previous dataset is disposed before the new one replaces it.
                If Not DBPP Is Nothing Then DBPP.Dispose()
                DBPP = dsPP
                gStatus = "frmMain.InitData Create Adapters"
                DBPP.FilldsPPT()
                clsTVData.Application = My.Application
                Listview.Application = My.Application
                Listview.tvData = clsTVData
                clsTVData.DBPP = dsPP
                clsTVData.ShowNodeToolTips = True
                gStatus = "frmMain.InitData Load Data"
                clsTVData.LoadData(Listview, _InitialPCatID, _InitialTVDataPath)
                clsTVData.EditMenu = EditToolStripMenuItem
                Listview.EditMenuData = EditToolStripMenuItem
                Listview.EditMenuFTP = EditToolStripMenuItem
                clsTV.EditMenu = EditToolStripMenuItem

                DBPP = dsPP
                gStatus = "frmMain.InitData Writing Test Cat"
                ' Adding and deleting a dummy category checks that the database can be written;
                ' any failure falls into the Catch and offers to turn the database off.
                CatRowTest = DBPP.AddCategory("TestKKZYX", False, "Test")
                CatRowTest.Delete()
                DBPP.UpdateDTCat(CatRowTest, True)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "frmMain.InitData"))
                If MessageBox.Show(LibBrabeTro.ClsGlobal.GetLang("ErrorOpeningDB",
                                                                        "Fehler beim Öffnen der Datenbank!" & vbCrLf &
                                                                        "Möchten Sie die Datenbank ausschalten?",
                                                                        Me),
                                   "CloseDB", MessageBoxButtons.YesNo, MessageBoxIcon.Error, _
                                   MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                    ' gNoDB is saved so the next start skips the database entirely.
                    gNoDB = True
                    ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "gNoDB", CStr(True))
                End If
            End Try
        End If

        ' Also runs when gNoDB was already True on entry: clsTV is moved out of SplitContainer1
        ' into the outer panel, database menus are disabled and clsTVData is disposed.
        If gNoDB = True Then
            mnuDataBase.Checked = False
            If Not DBPP Is Nothing Then
                DBPP.Dispose()
                DBPP = Nothing
                dsPP = Nothing
            End If
            Me.SplitContainer1.Panel1.Controls.Remove(Me.clsTV)
            Me.SplitContainer.Panel1.Controls.Remove(Me.SplitContainer1)
            Me.SplitContainer.Panel1.Controls.Add(Me.clsTV)
            Me.mnuNewDB.Enabled = False
            Me.mnuOpenDatabase.Enabled = False
            Me.mnuImportDatabase.Enabled = False
            clsTVData.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Call sites pass the same variable as DBPathOrFile and DBPath, so the split works on that
    ''' value; e.g. "D:\Data\PP.sqlite" gives DBPath "D:\Data" and DBFile "PP.sqlite".
    ''' </summary>
    Private Sub CheckDBPathOrFile(DBPathOrFile As String, ByRef DBPath As String, ByRef DBFile As String)
        If File.Exists(DBPathOrFile) OrElse
            DBPathOrFile.IndexOf(".sqlite", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
            DBFile = Path.GetFileName(DBPath)
            DBPath = Path.GetDirectoryName(DBPath)
        Else
            ' Anything else counts as a folder: DBPath stays as given, e.g. "D:\Data", and the
            ' default file name is used.
            DBFile = "PPSqlite.sqlite"
        End If
    End Sub

End Class
