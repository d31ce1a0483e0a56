' Main-form logic for WIA setup, the favorites menu, the pictures-per-print menu, margin parsing
' and list view events. Favorites live in dataset tables: InitFav() starts at the root folder row
' with ID -1, and GetFavFolders and GetFavoritesOfFolder then walk it depth-first, building a
' submenu per folder through AddFavFolder and AddFavorite. Each menu item's Tag holds a props
' object with the row ID and row, so click handlers can find the row again after it becomes
' detached. The add handlers create a row, save it with the UpdateDT methods and append a menu
' item under the clicked item's owner. Option Compare Text makes the string comparisons here
' case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports clsPPData
Imports LibBrabeTro
Imports WIA

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

#Region " local Vars "

#End Region

#Region " Controls "

#End Region

#Region " CheckforWIAAut "
    ''' <summary>
    ''' Probes for the WIA automation library by creating its dialog object. If that fails, it
    ''' copies wiaaut.dll from the program folder into the system folder and registers it with
    ''' regsvr32, or reports the missing file and disables the WIA menus. While the scan menu is
    ''' still enabled, it then registers the program as the WIA camera handler and subscribes to a
    ''' WIA event.
    ''' </summary>
    Private Function CheckForWIAAut() As Boolean
        Try
            Dim WIADLL As New WIA.CommonDialog
        Catch ex As Exception
            ' The OrElse lets OS major version 6 and later proceed without the administrator role
            ' check; on older systems the copy and registration only run for administrators.
            If Environment.OSVersion.Version.Major >= 6 OrElse My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then    'Mit Vista gibt es kein System32\Dllcache mehr!
                Dim wiaaut As String = Path.Combine(My.Application.Info.DirectoryPath, "wiaaut.dll")
                If System.IO.File.Exists(wiaaut) Then
                    'Wenn wiaaaut nicht vorhanden ist kopieren
                    Dim wiautVarpath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "wiaaut.dll")
                    Try
                        ' Overwrite is False, so if the DLL already exists in the system folder
                        ' Copy throws and the message is shown, but regsvr32 still runs on the
                        ' existing file.
                        File.Copy(wiaaut, wiautVarpath, False)
                    Catch ex2 As Exception
                        MsgBox(ex2.Message)
                    End Try

                    'EXE ausfünren:
                    Dim RunSSI As Diagnostics.ProcessStartInfo = New Diagnostics.ProcessStartInfo("regsvr32.exe", Chr(34) & wiautVarpath & Chr(34))
                    ' Process.Start returns without waiting, so registration may still be running
                    ' when the code below continues.
                    Diagnostics.Process.Start(RunSSI)
                Else
                    MessageBox.Show(ClsGlobal.GetLang("wiautdllMissing", "Die Datei wiaaut.dll fehlt! Bitte installieren Sie diese Datei!", Me), "wiaaut.dll", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Disabling mnuWIAScan also skips the whole camera-registration block below,
                    ' because that block checks this flag.
                    mnuWIAScan.Enabled = False
                    mnuRemoveWIAHandler.Enabled = False
                End If
            Else
                MessageBox.Show(ClsGlobal.GetLang("AdminRightsRequired", "Administratorrechte sind zum registrieren von WIA erforderlich!", "general"), "Admin required!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try
        If mnuWIAScan.Enabled Then
            Try
                ' OrElse short-circuits, so the question is asked only when the ClsGlobal flag is
                ' False and the path stored through VB's own GetSetting is empty. Those are two
                ' separate settings stores.
                If CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "WiaCamRegistered", CStr(False), "")) OrElse GetSetting("PhotoPrinter", "Settings", "WiaCamRegisteredPath", "") <> "" OrElse MessageBox.Show(ClsGlobal.GetLang("RegisterWIACAM", "Möchten sie PhotoPrinter für den Import von Bildern registrieren?", "general"), "Register", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Try
                        ' Any earlier registration is removed first; errors from this step are
                        ' swallowed so registration still proceeds.
                        ClsWIA.UnRegisterWiaCamera()
                    Catch
                    End Try
                    ClsWIA.RegisterWiaCamera()
                    ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "WiaCamRegistered", CStr(True))
                    SaveSetting("PhotoPrinter", "Settings", "WiaCamRegisteredPath", Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe"))
                    ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "WiaCamRegisteredPath", "")

                Else
                    ' A declined prompt stores False, so the question comes back next start unless
                    ' the VB-store path is set.
                    ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "WiaCamRegistered", CStr(False))
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            WIADev = New DeviceManagerClass
            ' The event ID is subscribed for every device, using "*" as the device filter.
            WIADev.RegisterEvent("{A28BBADE-64B6-11D2-A231-00C04FA31809}", "*")
        End If
    End Function
#End Region

#Region " Favoriten "

    ''' <summary>
    ''' Moves favorites kept as plain settings under "PhotoPrinter/Favorites" into a newly created
    ''' folder row named "old" (localized). That folder is placed under the folder held in
    ''' mnuFavAddFolder.Tag and shown in mnuFavorites.
    ''' </summary>
    Private Sub InitFav(ByVal rootmnu As ToolStripMenuItem)
        Dim root As dsPP.FavoritesRow, nmfav As dsPP.FavFolderRow
        Dim fav As String
        Dim SettingNames() As String = ClsGlobal.EnumSetting("PhotoPrinter", "Favorites")
        If SettingNames IsNot Nothing Then
            Dim ToolFolder As ToolStripMenuItem
            Dim nfav As dsPP.FavFolderRow
            ' An empty settings array gives an upper bound of -1, so no "old" folder is created
            ' and nothing is migrated.
            If SettingNames.GetUpperBound(0) > -1 Then
                ' The Tag may hold a FavFolderProps, as set by InitFav(), or a bare folder row;
                ' either way the parent row is extracted.
                nfav = If(TypeOf mnuFavAddFolder.Tag Is FavFolderProps, DirectCast(mnuFavAddFolder.Tag, FavFolderProps).FavFolderRow, mnuFavAddFolder.Tag)
                nmfav = clsTVData.DBPP.FavFolder.AddFavFolderRow(clsTVData.DBPP.getNextMaxFavFolderID(Nothing), ClsGlobal.GetLang("old", "Alt", "general"), nfav)
                ToolFolder = AddFavFolder(nmfav, mnuFavorites)
                ' The folder row is saved before any favorite that references it.
                clsTVData.DBPP.UpdateDTFavFolder(Nothing, {nmfav}, True)
            Else
                ToolFolder = Nothing
                nmfav = Nothing
            End If
            If nmfav IsNot Nothing AndAlso ToolFolder IsNot Nothing Then
                For Each s As String In SettingNames
                    fav = ClsGlobal.GetSetting("PhotoPrinter", "Favorites", s, "", "")
                    If Not String.IsNullOrEmpty(fav) Then
                        ' Migrated entries carry only a file path, so they point at the
                        ' placeholder picture with ID -1 and an empty node path. mnuFav_Click
                        ' therefore opens them in path mode.
                        root = clsTVData.DBPP.Favorites.AddFavoritesRow(nmfav, clsTVData.DBPP.getNextMaxFavID(Nothing), fav, DBPP.Pictures.FindByID(-1), "")
                    Else
                        root = Nothing
                    End If
                    If root IsNot Nothing Then
                        clsTVData.DBPP.UpdateDTFavorites(Nothing, {root}, True)
                        AddFavorite(root, ToolFolder)
                    End If
                    ' Each setting is deleted even when its value was empty, so every legacy entry
                    ' is migrated at most once.
                    ClsGlobal.DeleteSetting("PhotoPrinter", "Favorites", s)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens a favorite. The Tag is either FavoritesProps or a plain path string. Whether the
    ''' viewer was visible is captured first, and the viewer is refreshed only in that case.
    ''' </summary>
    Friend Sub mnuFav_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim mnu As ToolStripItem = sender, fnm As String, nPath As String = "", flg As Boolean = _frmViewer.Visible, FavP As FavoritesProps, Favr As dsPP.FavoritesRow
        Dim tn As TreeNode, tns() As TreeNode
        If TypeOf mnu.Tag Is FavoritesProps Then
            FavP = mnu.Tag
            Favr = FavP.FavRow
            ' A detached cached row no longer belongs to its table, so it is looked up again by ID
            ' and cached back into the Tag.
            If Favr Is Nothing OrElse Favr.RowState = DataRowState.Detached Then
                Favr = clsTVData.DBPP.Favorites.FindByID(FavP.FavID)
                FavP.FavRow = Favr
            End If
            If Favr Is Nothing Then
                MessageBox.Show(ClsGlobal.GetLang("FavNotFound", "Der Favorit wurde nicht gefunden!" & vbCrLf & "Bitte aktualisieren Sie die Datenbank!", Me), "Not found!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            fnm = Favr.File
            nPath = Favr.NodePath
        Else
            Favr = Nothing
            fnm = mnu.Tag
        End If
        ' Path mode covers a plain path, a missing picture ID and the -1 placeholder; only
        ' favorites linked to a real picture use the database view.
        If Favr Is Nothing OrElse Favr.IsPictureIDNull OrElse Favr.PictureID = -1 Then
            'Path
            clsTV.Select()
            ' The favourite's folder is selected or loaded even when the list view is empty.
                If Listview.path <> Path.GetDirectoryName(fnm) Then
                    ' Reached only when the list view shows another folder (case-insensitive
                    ' comparison). Nodes.Find searches all levels by node Name, so folder nodes
                    ' must be keyed by their full directory path.
                    tns = clsTV.Nodes.Find(Path.GetDirectoryName(fnm), True)
                    If tns.GetUpperBound(0) > -1 Then
                        tn = tns(0)
                        clsTV.SelectedNode = tn
                    Else
                        ' When no node matches, the folder is loaded into the list view and the
                        ' search is repeated; if it still fails, the user is told and the method
                        ' stops.
                        LoadListView(Path.GetDirectoryName(fnm))
                        tns = clsTV.Nodes.Find(Path.GetDirectoryName(fnm), True)
                        If tns.GetUpperBound(0) > -1 Then
                            tn = tns(0)
                        Else
                            MsgBox(ClsGlobal.GetLang("PathNotFound", "Der Pfad für den ausgewählten Favoriten wurde nicht gefunden!", Me))
                            Exit Sub
                        End If
                    End If
                End If
                ' Setting SelImagePath selects the file in the list; the viewer then reads the
                ' selected list item.
                Listview.SelImagePath = fnm
                If flg Then
                    _frmViewer.GetImage(fnm, Listview.SelLVItem, Nothing)
                    _frmViewer.Show()
                End If
        Else
            'PictureID
            clsTVData.Select()
            ' Loads the picture-database view using the tree path saved with the favorite (nPath).
            clsTVData.LoadData(Listview, 0, nPath, "", True, False, False, False, False)

            Listview.SelImagePath = fnm
            If flg Then
                _frmViewer.GetImage(fnm, Listview.SelLVItem, Nothing)
                _frmViewer.Show()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the favorites menu from the dataset. It returns early without a dataset or when the
    ''' menu has no static items. The root folder row with ID -1 must exist, otherwise an exception
    ''' is thrown.
    ''' </summary>
    Private Sub InitFav()
        If DBPP Is Nothing Then Return
        If mnuFavorites.DropDownItems.Count = 0 Then Return
        Dim root As dsPP.FavoritesRow, rootfolder As dsPP.FavFolderRow, ToolItem As ToolStripItem, ToolFolder As ToolStripMenuItem
        Dim sBuilder As String
        Dim fav As String
        ClsGlobal.gStatus = "frmMain.InitFav Start"
        Cursor = Cursors.WaitCursor
        sBuilder = "&Favoriten"
        ToolFolder = mnuFavorites
        ' ImageKey values resolve against the MenuStrip's ImageList, which is borrowed from the
        ' tree view and must contain "ClosedFolder".
        Me.MenuStrip.ImageList = clsTV.ImageList
        ToolFolder.DropDownItems(0).ImageKey = "ClosedFolder"
        ToolFolder.DropDownItems(1).ImageKey = "ClosedFolder"
        If ToolFolder.DropDownItems.Count > 3 Then
            ' Removes at index 3 once per extra item, keeping the first three static entries. With
            ' 7 items the loop runs for i = 3 to 6, four removals, leaving 3.
            For i As Integer = 3 To ToolFolder.DropDownItems.Count - 1
                ToolFolder.DropDownItems.RemoveAt(3)
            Next
        End If

        ClsGlobal.gStatus = "frmMain.InitFav GetFavoritesOfFolder"
        rootfolder = DBPP.FavFolder.FindByID(-1)
        If rootfolder Is Nothing Then Throw New ApplicationException("RootFavFolder does not exist!")
        ' Both static add items get the root's props, so favorites and folders added from the top
        ' level go into the root folder.
        mnuAddFav.Tag = New FavFolderProps(rootfolder.ID, rootfolder)
        mnuFavAddFolder.Tag = mnuAddFav.Tag
        GetFavoritesOfFolder(ToolFolder, rootfolder)
        ClsGlobal.gStatus = "frmMain.InitFav GetFavFolders"
        GetFavFolders(ToolFolder, rootfolder)
        Cursor = Cursors.Default
        ClsGlobal.gStatus = "frmMain.InitFav End"
    End Sub

    ''' <summary>
    ''' Adds a menu item for every favorite row related to the folder; a Nothing folder or any
    ''' failure is rethrown wrapped in an ApplicationException.
    ''' </summary>
    Private Sub GetFavoritesOfFolder(ByRef ParentMenu As ToolStripMenuItem, ByRef FolderRow As dsPP.FavFolderRow)
        Dim FavRow As dsPP.FavoritesRow, FavRows() As dsPP.FavoritesRow
        Dim sErr As String = ""
        Try
            If FolderRow IsNot Nothing Then
                FavRows = FolderRow.GetFavoritesRows
            Else
                Throw New ApplicationException("FolderRow is nothing!")
            End If

            For Each FavRow In FavRows
                AddFavorite(FavRow, ParentMenu)
            Next

        Catch ex As Exception
            Throw New ApplicationException("frmMain.GetFavoritesOfFolder Error !", ex)
        Finally
            FavRow = Nothing
            FavRows = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Builds one favorite menu item. The label is the linked picture's name when a real picture
    ''' (ID not -1) exists, otherwise the file name. The picture row is loaded from the database
    ''' when it is not yet in the dataset.
    ''' </summary>
    Private Sub AddFavorite(ByVal FavRow As dsPP.FavoritesRow, ByVal ParentMenu As ToolStripMenuItem)
        Dim Picr As dsPP.PicturesRow, sName As String = "", ToolItem As ToolStripItem, itm As ToolStripMenuItem
        If FavRow.PicturesRow IsNot Nothing Then
            Picr = FavRow.PicturesRow
        ElseIf Not FavRow.IsPictureIDNull Then
            Picr = clsTVData.DBPP.FilldsPPTBYPictureID(FavRow.PictureID, True, Nothing)
        Else
            Picr = Nothing
        End If
        If Picr IsNot Nothing AndAlso Picr.ID <> -1 Then
            sName = Picr.Name
        Else
            sName = Path.GetFileName(FavRow.File)
        End If

        itm = ParentMenu.DropDownItems.Add(sName)
        itm.Tag = New FavoritesProps(FavRow.ID, FavRow)
        itm.Name = "mnuFavItem" & FavRow.File
        itm.ImageKey = "ClosedFolder"
        itm.ToolTipText = FavRow.File
        AddHandler itm.Click, AddressOf mnuFav_Click

        ' The delete sub-item shares the favorite's Tag, so FavDelete_Click receives the same ID
        ' and row.
        ToolItem = itm.DropDownItems.Add(ClsGlobal.GetLang("Delete", "löschen", Me))
        ToolItem.Name = "FavDelete" & FavRow.ID
        AddHandler ToolItem.Click, AddressOf FavDelete_Click
        ToolItem.Tag = itm.Tag
    End Sub

    ''' <summary>
    ''' Depth-first: each child folder gets its menu, then its favorites, then its own subfolders
    ''' through recursion. A Nothing parent falls back to the root row.
    ''' </summary>
    Private Sub GetFavFolders(ByRef ParentMenu As ToolStripMenuItem, ByVal ParentRow As dsPP.FavFolderRow)
        Dim FavFldr As dsPP.FavFolderRow, FavFldrs() As dsPP.FavFolderRow, ToolFolder As ToolStripMenuItem
        Dim sErr As String = ""
        Try
            If ParentRow Is Nothing Then ParentRow = DBPP.FavFolder.FindByID(-1)
            FavFldrs = ParentRow.GetFavFolderRows
            For Each FavFldr In FavFldrs
                ' The root row (ID -1) is skipped if it appears among the children, which keeps
                ' the recursion from re-entering the root.
                If FavFldr.ID <> -1 Then
                    ToolFolder = AddFavFolder(FavFldr, ParentMenu)
                    GetFavoritesOfFolder(ToolFolder, FavFldr)
                    GetFavFolders(ToolFolder, FavFldr)
                End If
            Next
        Catch ex As Exception
            Throw New ApplicationException("frmMain.GetFavFolders Error: ", ex)
        Finally
            FavFldrs = Nothing
            FavFldr = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Each folder submenu starts with "delete folder", then the two add items and a separator from
    ''' InsertStandardItems; favorites and subfolders follow. The new item is returned so callers
    ''' can nest into it.
    ''' </summary>
    Private Function AddFavFolder(ByVal drFavFolder As dsPP.FavFolderRow, ByVal ParentMenu As ToolStripMenuItem) As ToolStripMenuItem
        Dim ToolFolder As ToolStripMenuItem, ToolItem As ToolStripMenuItem
        ToolFolder = ParentMenu.DropDownItems.Add(drFavFolder.Name)
        ToolFolder.ImageKey = "ClosedFolder"
        ToolFolder.ToolTipText = drFavFolder.Name
        ToolFolder.Tag = New FavFolderProps(drFavFolder.ID, drFavFolder)

        ToolFolder.Name = "FavFldrFavFolder" & drFavFolder.ID
        ToolItem = ToolFolder.DropDownItems.Add(ClsGlobal.GetLang("DeleteFolder", "Ordner löschen", Me))
        AddHandler ToolItem.Click, AddressOf FavDelete_Click
        ToolItem.Name = "FavDeleteFolder" & ToolFolder.Name
        ToolItem.Tag = ToolFolder.Tag
        InsertStandardItems(ToolFolder, drFavFolder)

        Return ToolFolder
    End Function

    ''' <summary>
    ''' Both add items copy the folder's Tag, so their handlers know the target folder, and their
    ''' OwnerItem is this folder menu, where new entries are appended.
    ''' </summary>
    Private Sub InsertStandardItems(ByRef mfldr As ToolStripMenuItem, ByRef fldrRow As dsPP.FavFolderRow)
        Dim ToolItem As ToolStripItem

        ToolItem = mfldr.DropDownItems.Add(ClsGlobal.GetLang("mnuFavAdd", "hinzufügen", Me))
        ToolItem.Tag = mfldr.Tag
        ToolItem.Name = "fldrAddFAv" & fldrRow.ID
        ToolItem.ImageKey = "ClosedFolder"
        AddHandler ToolItem.Click, AddressOf mnuAddFav_Click
        ToolItem = mfldr.DropDownItems.Add(ClsGlobal.GetLang("mnuFavAddFolder", "Ordner hinzufügen", Me))
        ToolItem.Tag = mfldr.Tag
        ToolItem.Name = "fldrAddFldr" & fldrRow.ID
        ToolItem.ImageKey = "ClosedFolder"
        AddHandler ToolItem.Click, AddressOf mnuAddFavFolder_Click
        mfldr.DropDownItems.Add(New ToolStripSeparator)
    End Sub

    ''' <summary>
    ''' Without a list view category, the selected file path is stored with the placeholder picture.
    ''' With a category, the selected item's picture row and the selected tree node's full path are
    ''' stored, as mnuFav_Click's picture mode later needs. With no selection, nothing is added.
    ''' </summary>
    Private Sub mnuAddFav_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim nmf As ToolStripMenuItem, prps As FavFolderProps, fp As dsPP.FavoritesRow, spath As String, ldp As dsPP.PicturesRow
        nmf = sender
        prps = nmf.Tag
        fp = Nothing
        ' If the row cannot be found again, FindByID yields Nothing and the check below stops the
        ' handler.
        If prps.FavFolderRow.RowState = DataRowState.Detached Then prps.FavFolderRow = clsTVData.DBPP.FavFolder.FindByID(prps.FavFolderID)
        If prps.FavFolderRow Is Nothing Then
            MessageBox.Show(ClsGlobal.GetLang("FavFolderProps.FavFolderRowNotFound", "Der Favoritenordner wurde nicht gefunden!" & vbCrLf & "Bitte aktualisieren Sie die Datenbank!", Me), "FavFolder not found!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If Listview.Category Is Nothing Then
            spath = Listview.SelImagePath
            If Not String.IsNullOrEmpty(spath) Then
                fp = clsTVData.DBPP.Favorites.AddFavoritesRow(prps.FavFolderRow, clsTVData.DBPP.getNextMaxFavID(Nothing), spath, DBPP.Pictures.FindByID(-1), "")
            End If
        Else
            Dim dlvi As clsPictureDataListview.DataLVItem
            dlvi = Listview.SelLVItem
            If dlvi IsNot Nothing AndAlso clsTVData.SelectedNode IsNot Nothing Then fp = clsTVData.DBPP.Favorites.AddFavoritesRow(prps.FavFolderRow, clsTVData.DBPP.getNextMaxFavID(Nothing), dlvi.Name, dlvi.PictureRow, clsTVData.SelectedNode.FullPath)
        End If
        If fp IsNot Nothing Then
            clsTVData.DBPP.UpdateDTFavorites(Nothing, {fp}, True)
            ' The new favorite is appended at the end of the folder menu that owns the clicked add
            ' item.
            AddFavorite(fp, nmf.OwnerItem)
        End If
    End Sub

    Private Sub mnuAddFavFolder_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim prps As FavFolderProps, fp As dsPP.FavFolderRow, nmf As ToolStripMenuItem, fFav As dsPP.FavFolderRow, nName As String
        nmf = sender
        prps = nmf.Tag

        If prps.FavFolderRow.RowState = DataRowState.Detached Then prps.FavFolderRow = clsTVData.DBPP.FavFolder.FindByID(prps.FavFolderID)
        If prps.FavFolderRow Is Nothing Then
            MessageBox.Show(ClsGlobal.GetLang("FavFolderProps.FavFolderRowNotFound", "Der Favoritenordner wurde nicht gefunden!" & vbCrLf & "Bitte aktualisieren Sie die Datenbank!", Me), "FavFolder not found!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        fp = prps.FavFolderRow
        ' InputBox returns an empty string on cancel, so cancelling and entering no name both add
        ' nothing.
        nName = InputBox(ClsGlobal.GetLang("Name", "Name", "general"), ClsGlobal.GetLang("Folder", "Ordner", "general"), "")
        If nName <> "" Then
            fFav = clsTVData.DBPP.FavFolder.AddFavFolderRow(clsTVData.DBPP.getNextMaxFavFolderID(Nothing), nName, fp)
            ' The menu item is created before the row is saved here, the reverse of the order used
            ' in InitFav(rootmnu).
            AddFavFolder(fFav, nmf.OwnerItem)
            clsTVData.DBPP.UpdateDTFavFolder(Nothing, {fFav}, True)
        End If
    End Sub
#End Region

#Region " Treeview "
#End Region

#Region " PicturesPerPrint "
    ''' <summary>
    ''' Adds 11 checkable entries labelled 0 through 10; each Tag holds its number for
    ''' mnuPicturesPerPrint_Click. The loop body runs before the test, so 10 is included.
    ''' </summary>
    Private Sub InitPicturesPerPrintMenu()
        Dim newMnu As ToolStripMenuItem, i As Integer = 0
        Do
            newMnu = mnuPicturesPerPrint.DropDownItems.Add(i)
            newMnu.Name = mnuPicturesPerPrint.Name & i
            newMnu.Tag = i
            newMnu.CheckOnClick = True
            AddHandler newMnu.Click, AddressOf mnuPicturesPerPrint_Click
            i += 1
        Loop While i <= 10

    End Sub
#End Region

#Region " libprinter anpassung "
    ''' <summary>
    ''' Parses text shaped like Margins.ToString(), e.g. "[Margins Left=10 Right=20 Top=30
    ''' Bottom=40]". For Left, x lands just past "Left=", and the text up to the next space gives
    ''' 10; Bottom ends at "]". Each key must be present and followed by a space (Bottom by "]"),
    ''' otherwise the offsets go wrong and Substring or CInt throws.
    ''' </summary>
    Private Function strMarginsToMargins(ByVal Margins As String) As System.Drawing.Printing.Margins
        Dim left As Integer, right As Integer, top As Integer, bottom As Integer, x As Integer
        x = Margins.IndexOf("Left=") + 5
        left = CInt(Margins.Substring(x, Margins.IndexOf(" ", x) - x))
        x = Margins.IndexOf("Right=") + 6
        right = CInt(Margins.Substring(x, Margins.IndexOf(" ", x) - x))
        x = Margins.IndexOf("Top=") + 4
        top = CInt(Margins.Substring(x, Margins.IndexOf(" ", x) - x))
        x = Margins.IndexOf("Bottom=") + 7
        bottom = CInt(Margins.Substring(x, Margins.IndexOf("]", x) - x))
        Dim ret As New System.Drawing.Printing.Margins(left, right, top, bottom)
        Return ret
    End Function
#End Region

#Region " Listview Events "

    ''' <summary>
    ''' When a listed file is the one the viewer shows, under either of its two path properties, the
    ''' viewer's stream is closed and cleared so the file is no longer held open. Errors go to the
    ''' central handler.
    ''' </summary>
    Private Sub Listview_CloseAllOpenFiles(ByVal Sender As Object, ByVal e As PictureListView.ucPictureListview.CloseAllOpenFilesEventArgs) Handles Listview.CloseAllOpenFiles
        Try
            For Each fname As String In e.Files
                If fname = _frmViewer.PicPath OrElse fname = _frmViewer.UcpB.path Then
                    If _frmViewer.UcpB.Stream IsNot Nothing Then
                        _frmViewer.UcpB.Stream.Close()
                        _frmViewer.UcpB.Stream = Nothing
                    End If
                End If
            Next
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the Sort menu check mark in step with whether the list is sorted.
    ''' </summary>
    Private Sub Listview_ColumnSorted(ByVal sender As Object, ByVal e As PictureListView.ucPictureListview.ColumnSortedEventArgs) Handles Listview.ColumnSorted
        If e.Sorting <> SortOrder.None Then
            mnuSort.Checked = True
        Else
            mnuSort.Checked = False
        End If
    End Sub

#End Region

End Class
