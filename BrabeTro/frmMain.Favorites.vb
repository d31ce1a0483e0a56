' Builds the main form's favorites menu from the favorites dataset, sets up WIA scanning, fills
' the pictures-per-print menu, parses margin strings and reacts to two list view events. InitFav()
' keeps the first three menu items and rebuilds the rest, walking the folder tree down from the
' root row with ID -1. AddFavFolder and AddFavorite create each item with a props Tag that holds
' both the row and its ID, so click handlers can find the row again once it has been detached. New
' favorites and folders are saved at once and added under the menu that owns the clicked item, so
' the menu is never rebuilt. Option Compare Text makes every string comparison here
' case-insensitive, including the path checks.
Option Compare Text

Imports System.IO
Imports System.Drawing.Printing
Imports clsPPData
Imports LibBrabeTro

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang


#Region "Private and Global variables"
#End Region

#Region "Menues"

#End Region

#Region "Components"

#End Region

    ''' <summary>
    ''' Returns True only when WIA scanning ends up enabled. The scan menu starts out enabled, and
    ''' each failed branch turns it off again.
    ''' </summary>
    Private Function CheckForWIAAut() As Boolean
        Try
            Me.mnuWIAScan.Enabled = True
            ' Creating the WIA dialog object is only a probe: if the COM library is not
            ' registered, this throws, and the Catch tries to register it.
            Dim Tst = New WIA.CommonDialogClass
        Catch ex As Exception
            ' Registration goes ahead on OS major version 6 or later, where regsvr32 is started
            ' with the runas verb to ask for elevation, or when the user is already an
            ' administrator.
            If New Version(My.Computer.Info.OSVersion).Major >= 6 OrElse My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then

                Dim WIAAutDLL As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "wiaaut.dll")
                If System.IO.File.Exists(WIAAutDLL) Then
                    Dim strWIADLLPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "wiaaut.dll")
                    Try
                        Try
                            ' Passing False means an existing system copy is never overwritten. A
                            ' failed copy only shows its message, and registration still runs
                            ' against whatever file is in the system folder.
                            System.IO.File.Copy(WIAAutDLL, strWIADLLPath, False)
                        Catch exCopyWiAaut As Exception
                            MsgBox(exCopyWiAaut.Message)
                        End Try

                        Dim psi As ProcessStartInfo = New ProcessStartInfo("regsvr32.exe", Chr(34) & strWIADLLPath & Chr(34))
                        psi.Verb = "runas"
                        ' Waits at most 10 seconds for regsvr32. On a timeout the remove-handler
                        ' menu keeps its state. If the user turns down elevation, Process.Start
                        ' throws and the outer Catch disables both WIA menus.
                        If Process.Start(psi).WaitForExit(10000) Then
                            Me.mnuRemoveWIAHandler.Enabled = True
                        End If
                    Catch exDelayed As Exception
                        MsgBox(exDelayed.Message)
                        Me.mnuWIAScan.Enabled = False
                        Me.mnuRemoveWIAHandler.Enabled = False
                    End Try
                Else
                    MessageBox.Show(GetLang("wiautdllMissing", "Die Datei wiaaut.dll fehlt! Bitte installieren Sie diese Datei!", Me), "wiaaut.dll", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Me.mnuWIAScan.Enabled = False
                    Me.mnuRemoveWIAHandler.Enabled = False
                End If
            Else
                MessageBox.Show(GetLang("AdminRightsRequired", "Administratorrechte sind zum registrieren von WIA erforderlich!", "general"), "Admin required!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Me.mnuWIAScan.Enabled = False
                Me.mnuRemoveWIAHandler.Enabled = False
            End If
        End Try

        If Me.mnuWIAScan.Enabled Then
            Try
                ' OrElse short-circuits, so the question is asked only when neither the registered
                ' flag nor a stored path exists. A stored flag of False with no path still leads
                ' to the question.
                If CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "WiaCamRegistered", CStr(False), "")) OrElse _
                    Interaction.GetSetting("PhotoPrinter", "Settings", "WiaCamRegisteredPath", "") <> "" OrElse _
                    MessageBox.Show(GetLang("RegisterWIACAM", "Möchten sie PhotoPrinter für den Import von Bildern registrieren?", "general"), "Register", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Try
                        ' Any earlier registration is removed first and its errors are ignored, so
                        ' registering again replaces it instead of failing.
                        clsWIA.UnRegisterWiaCamera()
                    Catch ex As Exception

                    End Try
                    clsWIA.RegisterWiaCamera()
                    ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "WiaCamRegistered", CStr(True))
                    ' The executable path is written to the Interaction settings store, while the
                    ' ClsGlobal store gets an empty value for the same key.
                    Interaction.SaveSetting("PhotoPrinter", "Settings", "WiaCamRegisteredPath", System.IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe"))
                    ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "WiaCamRegisteredPath", "")
                Else
                    ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "WiaCamRegistered", CStr(False))
                End If
            Catch ex As System.Exception
                MsgBox(ex.Message)
            End Try
            _WIADev = New WIA.DeviceManagerClass
            ' Subscribes this device manager to the given WIA event for every device, because "*"
            ' matches all device IDs. This runs whenever scanning is enabled, whatever the user
            ' answered above.
            CType(_WIADev, WIA.IDeviceManager).RegisterEvent("{A28BBADE-64B6-11D2-A231-00C04FA31809}", "*")
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Moves favorites from the "Favorites" settings section into the dataset. They go into a new
    ''' folder, named from the "old" language key, under the folder held in mnuFavAddFolder.Tag.
    ''' Each setting is deleted afterwards.
    ''' </summary>
    Private Sub InitFav(rootmnu As System.Windows.Forms.ToolStripMenuItem)
        Dim Favs() As String = EnumSetting("PhotoPrinter", "Favorites")
        If Not Favs Is Nothing Then
            Dim mnuItem As ToolStripMenuItem
            Dim fldrFavorites As dsPP.FavFolderRow
            If Favs.GetUpperBound(0) > -1 Then
                ' The Tag can hold either a FavFolderProps, as InitFav() sets it, or a bare
                ' FavFolderRow, so both forms are unwrapped to the row.
                Dim RootRow As dsPP.FavFolderRow = If(TypeOf Me.mnuFavAddFolder.Tag Is FavFolderProps, CType(Me.mnuFavAddFolder.Tag, FavFolderProps).FavFolderRow, CType(Me.mnuFavAddFolder.Tag, dsPP.FavFolderRow))
                ' The folder row is created and saved only when at least one setting exists, which
                ' avoids an empty folder.
                fldrFavorites = Me.clsTVData.DBPP.FavFolder.AddFavFolderRow(Me.clsTVData.DBPP.getNextMaxFavFolderID(Nothing), GetLang("old", "Alt", "general"), RootRow)
                mnuItem = AddFavFolder(fldrFavorites, Me.mnuFavorites)
                Me.clsTVData.DBPP.UpdateDTFavFolder(Nothing, New dsPP.FavFolderRow() {fldrFavorites}, True)
            Else
                mnuItem = Nothing
                fldrFavorites = Nothing
            End If
            If Not fldrFavorites Is Nothing AndAlso Not mnuItem Is Nothing Then
                Dim FavPath As String
                Dim NewFavRow As dsPP.FavoritesRow
                For Each Favorite As String In Favs
                    FavPath = ClsGlobal.GetSetting("PhotoPrinter", "Favorites", Favorite, "", "")
                    If Not String.IsNullOrEmpty(FavPath) Then
                        NewFavRow = Me.clsTVData.DBPP.Favorites.AddFavoritesRow(fldrFavorites, Me.clsTVData.DBPP.getNextMaxFavID(Nothing), FavPath, DBPP.Pictures.FindByID(-1), "")
                    Else
                        NewFavRow = Nothing
                    End If
                    If Not NewFavRow Is Nothing Then
                        Me.clsTVData.DBPP.UpdateDTFavorites(Nothing, New dsPP.FavoritesRow() {NewFavRow}, True)
                        AddFavorite(NewFavRow, mnuItem)
                    End If
                    ' The setting is deleted even when its path was empty and no row was made, so
                    ' each old entry is migrated or dropped exactly once.
                    ClsGlobal.DeleteSetting("PhotoPrinter", "Favorites", Favorite)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens a favorite. The Tag is either a FavoritesProps, as set by AddFavorite, or a plain file
    ''' path string. Favorites without a real picture (null or -1 picture ID) go through the folder
    ''' tree and file path. Others are loaded through the database view by their stored node path.
    ''' </summary>
    Friend Sub mnuFav_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tmi As ToolStripItem = DirectCast(sender, ToolStripItem)
        Dim nodePath As String = ""
        Dim favfile As String

        Dim viewerVisible As Boolean = _frmViewer.Visible
        Dim fav As dsPP.FavoritesRow

        If TypeOf tmi.Tag Is FavoritesProps Then
            Dim FavPrps As FavoritesProps = DirectCast(tmi.Tag, FavoritesProps)
            fav = FavPrps.FavRow
            ' A row detached by a dataset reload is looked up again by its saved ID, and the
            ' result is cached back into the Tag for later clicks.
            If fav Is Nothing OrElse fav.RowState = DataRowState.Detached Then
                fav = clsTVData.DBPP.Favorites.FindByID(FavPrps.FavID)
                FavPrps.FavRow = fav
            End If
            If fav Is Nothing Then
                MessageBox.Show(GetLang("FavNotFound", "Der Favorit wurde nicht gefunden!" & vbCrLf & "Bitte aktualisieren Sie die Datenbank!", Me), "Not found!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            favfile = fav.File
            nodePath = fav.NodePath
        Else
            fav = Nothing
            favfile = CStr(tmi.Tag)
        End If

        If fav Is Nothing OrElse fav.IsPictureIDNull OrElse fav.PictureID = -1 Then
            clsTV.Select()
            ' The tree is only moved when the list does not already show the favorite's directory.
            ' The case-insensitive comparison means "C:\Pics" matches "c:\pics".
            If CType(Listview, PictureListView.ucPictureListview).path <> Path.GetDirectoryName(favfile) Then
                Dim FoundNodes() As TreeNode = clsTV.Nodes.Find(Path.GetDirectoryName(favfile), True)
                Dim FoundNode As TreeNode
                If FoundNodes.GetUpperBound(0) > -1 Then
                    FoundNode = FoundNodes(0)
                    clsTV.SelectedNode = FoundNode
                Else
                    ' When the directory has no tree node yet, loading it into the list view is
                    ' expected to create one, so the search runs a second time. If it still finds
                    ' nothing, the click stops with a message.
                    Call LoadListView(Path.GetDirectoryName(favfile))
                    FoundNodes = clsTV.Nodes.Find(Path.GetDirectoryName(favfile), True)
                    If FoundNodes.GetUpperBound(0) > -1 Then
                        FoundNode = FoundNodes(0)
                    Else
                        MsgBox(GetLang("PathNotFound", "Der Pfad für den ausgewählten Favoriten wurde nicht gefunden!", Me))
                        Exit Sub
                    End If
                End If
            End If
            ' Setting SelImagePath selects the file in the list. The viewer is refreshed only if
            ' it was visible before the click, as captured at the start.
            Listview.SelImagePath = favfile
            If viewerVisible Then
                _frmViewer.GetImage(favfile, (CType(Listview, PictureListView.ucPictureListview).SelLVItem), Nothing)
                _frmViewer.Show()
            End If
        Else
            clsTVData.Select()

            ' Loads the database view at the favorite's stored node path so the picture can be
            ' selected by its file value.
            clsTVData.LoadData(Listview, 0, nodePath, "", True, False, False, False, False)

            Listview.SelImagePath = favfile
            If viewerVisible Then
                _frmViewer.GetImage(favfile, (CType(Listview, PictureListView.ucPictureListview).SelLVItem), Nothing)
                _frmViewer.Show()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the favorites menu from the dataset. It does nothing until the dataset exists and
    ''' the menu has its designer items.
    ''' </summary>
    Private Sub InitFav()
        If DBPP Is Nothing Then
            Exit Sub
        ElseIf Me.mnuFavorites.DropDownItems.Count = 0 Then
            Exit Sub
        End If
        gStatus = "frmMain.InitFav Start"

        Me.Cursor = Cursors.WaitCursor

        Dim RootRow As dsPP.FavFolderRow
        Dim mnuRoot As ToolStripMenuItem = Me.mnuFavorites

        Me.MenuStrip.ImageList = Me.clsTV.ImageList
        ' Items 0 and 1 are the fixed entries that get folder icons. Index 2 and below are kept,
        ' and everything from index 3 on is regenerated.
        mnuRoot.DropDownItems(0).ImageKey = "ClosedFolder"
        mnuRoot.DropDownItems(1).ImageKey = "ClosedFolder"

        If mnuRoot.DropDownItems.Count > 3 Then
            ' Removing at index 3 repeatedly works because later items shift down. With 7 items,
            ' the loop runs 4 times and leaves 3.
            For i As Integer = 3 To mnuRoot.DropDownItems.Count - 1
                mnuRoot.DropDownItems.RemoveAt(3)
            Next
        End If

        gStatus = "frmMain.InitFav GetFavoritesOfFolder"
        ' The root folder is the row with ID -1. Without it no favorites can be placed, so the
        ' rebuild stops with an exception.
        RootRow = DBPP.FavFolder.FindByID(-1)
        If RootRow Is Nothing Then
            Throw New ApplicationException("RootFavFolder does not exist!")
        End If
        Me.mnuAddFav.Tag = New FavFolderProps(RootRow.ID, RootRow)
        ' Both root entries share one FavFolderProps, so adding a favorite or a folder from the
        ' root targets the same row.
        Me.mnuFavAddFolder.Tag = Me.mnuAddFav.Tag
        GetFavoritesOfFolder(mnuRoot, RootRow)
        gStatus = "frmMain.InitFav GetFavFolders"
        GetFavFolders(mnuRoot, RootRow)

        Me.Cursor = Cursors.Default
        gStatus = "frmMain.InitFav End"
    End Sub
    ''' <summary>
    ''' Adds a menu item for every favorite row of the folder. Any failure, including a missing
    ''' folder row, is rethrown wrapped with this method's name.
    ''' </summary>
    Private Sub GetFavoritesOfFolder(ByRef ParentMenu As System.Windows.Forms.ToolStripMenuItem, ByRef FolderRow As dsPP.FavFolderRow)
        Dim Row As dsPP.FavoritesRow = Nothing, Rows() As dsPP.FavoritesRow = Nothing
        Try
            If Not FolderRow Is Nothing Then
                Rows = FolderRow.GetFavoritesRows
            Else
                Throw New ApplicationException("FolderRow is nothing!")
            End If
            For Each Row In Rows
                AddFavorite(Row, ParentMenu)
            Next
        Catch ex As Exception
            Throw New ApplicationException("frmMain.GetFavoritesOfFolder Error !", ex)
        Finally
            Row = Nothing
            Rows = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Creates the clickable item for one favorite plus a delete subitem. The display text is the
    ''' picture name when a real picture row (ID not -1) can be found, otherwise the file name.
    ''' </summary>
    Private Sub AddFavorite(ByVal FavRow As dsPP.FavoritesRow, ByVal ParentMenu As System.Windows.Forms.ToolStripMenuItem)
        Dim strText As String = ""

        Dim mnu As System.Windows.Forms.ToolStripMenuItem
        Dim PicRow As dsPP.PicturesRow

        If Not FavRow.PicturesRow Is Nothing Then
            PicRow = FavRow.PicturesRow
        ElseIf Not FavRow.IsPictureIDNull Then
            ' If the related picture row is not loaded, it is fetched from the database by its ID.
            PicRow = clsTVData.DBPP.FilldsPPTBYPictureID(FavRow.PictureID, True, Nothing)
        Else
            PicRow = Nothing
        End If

        If Not PicRow Is Nothing AndAlso PicRow.ID <> -1 Then
            strText = PicRow.Name
        Else
            strText = System.IO.Path.GetFileName(FavRow.File)
        End If
        mnu = CType(ParentMenu.DropDownItems.Add(strText), ToolStripMenuItem)
        ' FavoritesProps keeps both the ID and the row, so mnuFav_Click can find the row again
        ' once it is detached.
        mnu.Tag = New FavoritesProps(FavRow.ID, FavRow)
        mnu.Name = "mnuFavItem" & FavRow.File
        mnu.ImageKey = "ClosedFolder"
        mnu.ToolTipText = FavRow.File

        AddHandler mnu.Click, AddressOf mnuFav_Click

        Dim del As ToolStripItem = mnu.DropDownItems.Add(GetLang("Delete", "löschen", Me))
        del.Name = "FavDelete" & CStr(FavRow.ID)
        AddHandler del.Click, AddressOf FavDelete_Click
        ' The delete entry shares the favorite's Tag, so FavDelete_Click receives the same row and
        ' ID.
        del.Tag = mnu.Tag
    End Sub
    ''' <summary>
    ''' Builds the folder tree recursively: each child folder gets its menu, then its favorites,
    ''' then its own subfolders. A Nothing parent falls back to the root row.
    ''' </summary>
    Private Sub GetFavFolders(ByRef ParentMenu As System.Windows.Forms.ToolStripMenuItem, ByVal ParentRow As dsPP.FavFolderRow)
        Dim Rows() As dsPP.FavFolderRow, Row As dsPP.FavFolderRow
        Dim mnu As System.Windows.Forms.ToolStripMenuItem
        Try
            If ParentRow Is Nothing Then
                ParentRow = DBPP.FavFolder.FindByID(-1)
            End If
            Rows = ParentRow.GetFavFolderRows
            For Each Row In Rows
                ' The root row (ID -1) is never shown as a subfolder, which also keeps the
                ' recursion from entering the root again.
                If Row.ID <> -1 Then
                    mnu = AddFavFolder(Row, ParentMenu)
                    GetFavoritesOfFolder(mnu, Row)
                    GetFavFolders(mnu, Row)
                End If
            Next
        Catch ex As Exception
            Throw New ApplicationException("frmMain.GetFavFolders Error: ", ex)
        Finally
            Rows = Nothing
            Row = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Creates a folder's menu and returns it, so callers can fill it. The resulting dropdown order
    ''' is the delete-folder entry, then the standard add entries and a separator, then whatever
    ''' callers append.
    ''' </summary>
    Private Function AddFavFolder(ByVal drFavFolder As dsPP.FavFolderRow, ByVal ParentMenu As System.Windows.Forms.ToolStripMenuItem) As System.Windows.Forms.ToolStripMenuItem

        Dim FldrParent As ToolStripMenuItem = CType(ParentMenu.DropDownItems.Add(drFavFolder.Name), ToolStripMenuItem)
        Dim mDel As ToolStripMenuItem

        FldrParent.ImageKey = "ClosedFolder"
        FldrParent.ToolTipText = drFavFolder.Name
        FldrParent.Tag = New FavFolderProps(drFavFolder.ID, drFavFolder)
        FldrParent.Name = "FavFldrFavFolder" & CStr(drFavFolder.ID)
        ' The delete-folder entry reuses the folder's Tag, so FavDelete_Click can tell a folder
        ' apart from a favorite by the type of the Tag.
        mDel = CType(FldrParent.DropDownItems.Add(GetLang("DeleteFolder", "Ordner löschen", Me)), ToolStripMenuItem)
        AddHandler mDel.Click, AddressOf FavDelete_Click
        mDel.Name = "FavDeleteFolder" & FldrParent.Name
        mDel.Tag = FldrParent.Tag


        InsertStandardItems(FldrParent, drFavFolder)

        Return FldrParent
    End Function
    ''' <summary>
    ''' Adds "add favorite" and "add folder" entries that carry the folder's Tag. Their handlers add
    ''' new items to the item's OwnerItem, which is this folder menu.
    ''' </summary>
    Private Sub InsertStandardItems(ByRef mfldr As System.Windows.Forms.ToolStripMenuItem, ByRef fldrRow As dsPP.FavFolderRow)
        Dim mTmp As ToolStripItem

        mTmp = mfldr.DropDownItems.Add(GetLang("mnuFavAdd", "hinzufügen", Me))
        mTmp.Tag = mfldr.Tag
        mTmp.Name = "fldrAddFAv" & CStr(fldrRow.ID)

        mTmp.ImageKey = "ClosedFolder"
        AddHandler mTmp.Click, AddressOf mnuAddFav_Click

        mTmp = mfldr.DropDownItems.Add(GetLang("mnuFavAddFolder", "Ordner hinzufügen", Me))
        mTmp.Tag = mfldr.Tag
        mTmp.Name = "fldrAddFldr" & CStr(fldrRow.ID)
        mTmp.ImageKey = "ClosedFolder"
        AddHandler mTmp.Click, AddressOf mnuAddFavFolder_Click
        mfldr.DropDownItems.Add(New ToolStripSeparator)
    End Sub
    ''' <summary>
    ''' Adds the current selection as a favorite in the folder named by the Tag. In file browsing
    ''' mode (no Category), only the image path is stored, with the placeholder picture row -1 and
    ''' an empty node path. In database mode, the picture row and the tree node's full path are
    ''' stored.
    ''' </summary>
    Private Sub mnuAddFav_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddFav.Click
        Dim im As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim FldrProps As FavFolderProps = DirectCast(im.Tag, FavFolderProps)
        Dim FavRow As dsPP.FavoritesRow = Nothing
        ' A folder row detached by a reload is looked up again by ID. If it was deleted, the
        ' lookup returns Nothing and the message below appears.
        If FldrProps.FavFolderRow.RowState = DataRowState.Detached Then
            FldrProps.FavFolderRow = clsTVData.DBPP.FavFolder.FindByID(FldrProps.FavFolderID)
        End If
        If FldrProps.FavFolderRow Is Nothing Then
            MessageBox.Show(GetLang("FavFolderProps.FavFolderRowNotFound", "Der Favoritenordner wurde nicht gefunden!" & vbCrLf & "Bitte aktualisieren Sie die Datenbank!", Me), "FavFolder not found!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If Listview.Category Is Nothing Then
            Dim fav As String = Listview.SelImagePath
            If Not String.IsNullOrEmpty(fav) Then
                FavRow = clsTVData.DBPP.Favorites.AddFavoritesRow(FldrProps.FavFolderRow, clsTVData.DBPP.getNextMaxFavID(Nothing), fav, DBPP.Pictures.FindByID(-1), "")
            End If
        Else
            Dim SelLVItem As clsPictureDataListview.DataLVItem = CType(CType(Listview, PictureListView.ucPictureListview).SelLVItem, clsPictureDataListview.DataLVItem)
            If Not SelLVItem Is Nothing AndAlso Not Me.clsTVData.SelectedNode Is Nothing Then
                FavRow = clsTVData.DBPP.Favorites.AddFavoritesRow(FldrProps.FavFolderRow, clsTVData.DBPP.getNextMaxFavID(Nothing), SelLVItem.Name, SelLVItem.PictureRow, Me.clsTVData.SelectedNode.FullPath)
            End If
        End If
        If Not FavRow Is Nothing Then
            ' The new row is saved at once and added to the owning menu without rebuilding the
            ' whole favorites menu.
            clsTVData.DBPP.UpdateDTFavorites(Nothing, New dsPP.FavoritesRow() {FavRow}, True)
            AddFavorite(FavRow, CType(im.OwnerItem, ToolStripMenuItem))
        End If
    End Sub
    Private Sub mnuAddFavFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFavAddFolder.Click
        Dim im As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim FldrProps As FavFolderProps = DirectCast(im.Tag, FavFolderProps)
        If FldrProps.FavFolderRow.RowState = DataRowState.Detached Then
            FldrProps.FavFolderRow = clsTVData.DBPP.FavFolder.FindByID(FldrProps.FavFolderID)
        End If
        If FldrProps.FavFolderRow Is Nothing Then
            MessageBox.Show(GetLang("FavFolderProps.FavFolderRowNotFound", "Der Favoritenordner wurde nicht gefunden!" & vbCrLf & "Bitte aktualisieren Sie die Datenbank!", Me), "FavFolder not found!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim ParentRow As dsPP.FavFolderRow = FldrProps.FavFolderRow

        ' InputBox returns an empty string on Cancel, so cancelling creates no folder.
        Dim folder As String = InputBox(GetLang("Name", "Name", "general"), GetLang("Folder", "Ordner", "general"))
        If folder <> "" Then
            Dim ChildRow As dsPP.FavFolderRow

            ' The new ID comes from the dataset's current maximum. The row is added under the
            ' folder taken from the clicked item's Tag.
            ChildRow = clsTVData.DBPP.FavFolder.AddFavFolderRow(clsTVData.DBPP.getNextMaxFavFolderID(Nothing), folder, ParentRow)
            AddFavFolder(ChildRow, CType(im.OwnerItem, ToolStripMenuItem))
            clsTVData.DBPP.UpdateDTFavFolder(Nothing, New dsPP.FavFolderRow() {ChildRow}, True)
        End If
    End Sub
    Private Sub InitPicturesPerPrintMenu()
        ' Creates 11 entries, for 0 through 10. Each one's Tag holds its number as an Integer for
        ' the click handler.
        For i As Integer = 0 To 10
            Dim ni As ToolStripMenuItem = CType(Me.mnuPicturesPerPrint.DropDownItems.Add(CStr(i)), ToolStripMenuItem)
            ni.Name = Me.mnuPicturesPerPrint.Name & CStr(i)
            ni.Tag = i
            ni.CheckOnClick = True
            AddHandler ni.Click, AddressOf mnuPicturesPerPrint_Click
        Next
    End Sub

    ''' <summary>
    ''' Parses the text form of Margins, such as "[Margins Left=10 Right=20 Top=30 Bottom=40]". Each
    ''' value runs from after its "Key=" to the next space, and Bottom runs to the closing bracket.
    ''' That example gives Margins(10, 20, 30, 40).
    ''' </summary>
    Private Function strMarginsToMargins(ByVal Margins As String) As Margins
        Dim mL As Integer
        Dim mR As Integer
        Dim mT As Integer
        Dim mB As Integer
        Dim posL As Integer = Margins.IndexOf("Left=") + 5
        ' For "Left=10 Right", posL points at "1", and the next space is two characters later, so
        ' Substring reads "10".
        mL = CInt(Margins.Substring(posL, Margins.IndexOf(" ", posL) - posL))
        posL = Margins.IndexOf("Right=") + 6
        mR = CInt(Margins.Substring(posL, Margins.IndexOf(" ", posL) - posL))
        posL = Margins.IndexOf("Top=") + 4
        mT = CInt(Margins.Substring(posL, Margins.IndexOf(" ", posL) - posL))
        posL = Margins.IndexOf("Bottom=") + 7
        mB = CInt(Margins.Substring(posL, Margins.IndexOf("]", posL) - posL))

        Return New Margins(mL, mR, mT, mB)
    End Function

    ''' <summary>
    ''' Closes and clears the viewer's open stream for any listed file that the viewer now shows, by
    ''' either its picture path or its control path, which releases the file handle.
    ''' </summary>
    Private Sub Listview_CloseAllOpenFiles(ByVal Sender As Object, ByVal e As PictureListView.ucPictureListview.CloseAllOpenFilesEventArgs) Handles Listview.CloseAllOpenFiles
        Try
            For Each file As String In e.Files
                If file = Me._frmViewer.PicPath OrElse file = Me._frmViewer.UcpB.path Then
                    If Not Me._frmViewer.UcpB.Stream Is Nothing Then
                        Me._frmViewer.UcpB.Stream.Close()
                        Me._frmViewer.UcpB.Stream = Nothing
                    End If
                End If
            Next
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
        End Try
    End Sub


    ''' <summary>
    ''' Keeps the Sort menu check in step with the list: it is checked for any ascending or
    ''' descending sort and cleared when the sort is None.
    ''' </summary>
    Private Sub Listview_ColumnSorted(ByVal sender As Object, ByVal e As PictureListView.ucPictureListview.ColumnSortedEventArgs) Handles Listview.ColumnSorted
        If e.Sorting <> SortOrder.None Then
            Me.mnuSort.Checked = True
        Else
            Me.mnuSort.Checked = False
        End If
    End Sub

End Class
