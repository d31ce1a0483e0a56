' Loads an FTP directory listing into the picture list view and turns each remote entry into a
' list item. LoadFTPDir clears the view and sets _Path, which InsertLVItem compares against,
' before it lists the remote folder. It puts back the unsaved and checked items first, then turns
' every listing line into ExtFileInfo and FTPProps and hands it to InsertLVItem. InsertLVItem
' sorts entries into picture files, directories and other files, adds them to Items or to the
' virtual-mode cache, and calls AddLVSubItems to fill the columns. Items are keyed by the user
' name, "@" and the full URI, and SetSelImagePath finds them by that key.
Imports System.IO
Imports LibBrabeTro
Imports LibBrabeTro.clsFTPWebDav
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.ClsGlobal

Partial Public Class clsPictureFTPListview
    Inherits PictureListView.ucPictureListview

    ''' <summary>
    ''' Returns the new item, or Nothing when the entry was skipped, already present or belongs to a
    ''' folder other than the one shown. The key FullFilePath is the credential user name, "@" and
    ''' FullUri, which is the same form LoadFTPDir stores in _Path and AddLVSubItems never changes.
    ''' In sorted mode the new item goes before the first existing item whose text is greater;
    ''' otherwise it is appended.
    ''' </summary>
    Public Overloads Function InsertLVItem(ByVal FTPProps As FTPProps, Optional ByVal sort As Boolean = False, Optional ByVal UpdateVCache As Boolean = True, Optional ByVal blnLoadIfvisible As Boolean = False, Optional ByRef LargeImage As System.Drawing.Image = Nothing, Optional ByRef SmallImage As System.Drawing.Image = Nothing, Optional ByVal blnIsDirectory As Boolean = False, Optional ByVal blnIsFile As Boolean = False) As ListViewItem
        gStatus = "clsPictureFTPListview.InsertLVItemFTP Start"
        Dim i As Integer
        Dim FullFilePath As String
        Dim lvItem As FTPLVItem
        Dim myItem As ListViewItem
        Dim blnIsSorted As Boolean
        ' The list ends with a dot so that a lookup of extension & "." only matches a whole entry:
        ' ".jpg." is found, while ".jp." is not. The raw extension is joined in just before that
        ' final dot, so it must use the same dotted form to match.
        Dim ImageExtensions As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(_ShowRaw, _RawExtension, "") & "."

        myItem = Nothing
        lvItem = Nothing
        FullFilePath = FTPProps.Credentials.UserName & "@" & FTPProps.FullUri.ToString()
        ' Only entries whose server URI, or server URI plus folder, equals the current path are
        ' accepted, with trailing slashes removed on both sides; anything else falls straight
        ' through to return Nothing.
        If FTPProps.Credentials.UserName & "@" & RemoveLastSlash(FTPProps.ServerUri.ToString) = RemoveLastSlash(path) OrElse
            FTPProps.Credentials.UserName & "@" & RemoveLastSlash(CreateNewURI(FTPProps.ServerUri, FTPProps.Folder).ToString) = RemoveLastSlash(path) Then
            Dim strExtension As String
            Dim Size As Int64 = If(FTPProps.extFileInfo IsNot Nothing, FTPProps.extFileInfo.Size, 0)
            Dim strName As String = FTPProps.File
            ' Display name falls back from File to Folder, and then to the text after the last "/"
            ' of the server URI, which is empty when that URI ends with a slash.
            If String.IsNullOrEmpty(strName) Then
                strName = FTPProps.Folder
            End If
            If String.IsNullOrEmpty(strName) Then
                i = FTPProps.ServerUri.ToString.LastIndexOf("/")
                If i <> -1 Then
                    strName = FTPProps.ServerUri.ToString.Substring(i + 1)
                End If
            End If
            ' Called from a worker thread, the insert is repeated on the UI thread with only
            ' FTPProps and sort; the other optional arguments take their defaults in that call.
            If Me.InvokeRequired Then
                Dim d As New InsertFTPLVItemCallback(AddressOf InsertLVItem)
                Return CType(Me.Invoke(d, New Object() {FTPProps, sort}), ListViewItem)
            Else
                Try
                    ' AndAlso binds tighter than OrElse, so this reads as (not a directory and
                    ' flagged as a file) or (listing info says Normal type).
                    If blnIsDirectory = False AndAlso blnIsFile _
                        OrElse FTPProps.extFileInfo IsNot Nothing AndAlso FTPProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.Normal Then

                        ' A file is skipped when its full path matches RegExThumb, it has no
                        ' extension, the extension is not in ImageExtensions, or its size is zero
                        ' or unknown. For example, "A.JPG" becomes ".jpg", and ".jpg." is found in
                        ' the list.
                        strExtension = IO.Path.GetExtension(strName).ToLower
                        '--------------Pictures------------------------
                        '   .jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm
                        If RegExThumb.IsMatch(FullFilePath) OrElse String.IsNullOrEmpty(strExtension) OrElse
                            ImageExtensions.IndexOf(strExtension & ".") = -1 OrElse Size <= 0 Then

                        Else
                            ' A new item is made only if the key is not already in Items (or in
                            ' the cache in virtual mode) and not already held in the checked or
                            ' selected collections, which LoadChecked may already have put in
                            ' place.
                            If Me.VirtualMode = False AndAlso Me.Items.ContainsKey(FullFilePath) = False AndAlso (_colChecked.Count = 0 OrElse _colChecked.Contains(FullFilePath) = False) OrElse
                                Me.VirtualMode AndAlso MyCache.Contains(FullFilePath) = False AndAlso (_colSelected.Count = 0 OrElse _colSelected.Contains(FullFilePath) = False) Then
                                SetStatusLabel(GetLang("Insert", "Füge ein", "general") & " " & FullFilePath)
                                myItem = New FTPLVItem(strName)
                                lvItem = CType(myItem, FTPLVItem)
                                SetLVItemProps(myItem, Nothing, Nothing, Size, FullFilePath, -1, False, True)
                                lvItem.FTPProps = FTPProps
                                myItem.Name = FullFilePath
                                ' Unsorted inserts append directly; VirtualListSize is only
                                ' resynced when UpdateVCache is set, so bulk callers can defer it.
                                If sort = False Then
                                    If Me.VirtualMode Then
                                        _myCache.Add(myItem)
                                        If UpdateVCache Then Me.VirtualListSize = _myCache.Count
                                    Else
                                        Me.Items.Add(myItem)
                                    End If
                                Else
                                    If Me.VirtualMode Then
                                        ' Linear scan for the insert position. If the cache holds
                                        ' "a.jpg" and "c.jpg" and "b.jpg" arrives, the loop stops
                                        ' at i = 1 and the item is inserted between them. With no
                                        ' greater item, blnIsSorted stays False and the item is
                                        ' appended.
                                        For i = 0 To _myCache.Count - 1
                                            If _myCache.Item(i).Text > strName Then
                                                blnIsSorted = True
                                                Exit For
                                            End If
                                        Next
                                        If blnIsSorted Then
                                            _myCache.Insert(i, myItem)
                                        Else
                                            _myCache.Add(myItem)
                                        End If
                                        ' Only an item that falls within the visible client area
                                        ' is redrawn.
                                        If myItem.Bounds.IntersectsWith(Me.ClientRectangle) Then RedrawItems(myItem.Index, myItem.Index, False)
                                        If UpdateVCache Then Me.VirtualListSize = _myCache.Count
                                    Else
                                        For i = 0 To Me.Items.Count - 1
                                            If Me.Items.Item(i).Text > strName Then
                                                blnIsSorted = True
                                                Exit For
                                            End If
                                        Next
                                        If blnIsSorted Then
                                            Me.Items.Insert(i, myItem)
                                            ' When pictures are not loaded on scroll,
                                            ' OnScrollFinished is called right away so that
                                            ' visible items get their images.
                                            If _LoadPicsOnScroll Then
                                                RedrawItems(myItem.Index, myItem.Index, False)
                                            Else
                                                OnScrollFinished(False)
                                            End If
                                        Else
                                            Me.Items.Add(myItem)
                                            If _LoadPicsOnScroll Then
                                                RedrawItems(myItem.Index, myItem.Index, False)
                                            Else
                                                OnScrollFinished(False)
                                            End If
                                        End If
                                    End If
                                End If

                                ' The large and small images are always appended together so that
                                ' one index, taken from the large list's last position, is valid
                                ' in both lists.
                                If LargeImage IsNot Nothing AndAlso SmallImage IsNot Nothing Then
                                    LargeImageList.Images.Add(LargeImage)
                                    SmallImageList.Images.Add(SmallImage)
                                    myItem.ImageIndex = LargeImageList.Images.Count - 1
                                End If

                                AddLVSubItems(myItem, Nothing)
                                SetLVToolTipText(myItem)
                                ' An immediate draw happens only in non-virtual mode, with scroll
                                ' loading off, when the caller asked for it and the item is on
                                ' screen; _Scroll is reset to -1 before drawing.
                                If blnLoadIfvisible AndAlso _LoadPicsOnScroll = False AndAlso Me.VirtualMode = False AndAlso
                                       Me.ClientRectangle.IntersectsWith(myItem.Bounds) Then
                                    _Scroll = -1
                                    Me.DrawLVItem(myItem, False, False)
                                End If
                            ElseIf String.IsNullOrEmpty(FullFilePath) = False Then
                                ' An entry that is already present is refreshed in place through
                                ' UpdateLVItem instead of being added twice.
                                If Me.VirtualMode = False AndAlso Me.Items.ContainsKey(FullFilePath) OrElse
                                    (Me.VirtualMode AndAlso MyCache.Contains(FullFilePath)) Then

                                    UpdateLVItem(FTPProps, "", False, False)
                                End If
                            End If
                        End If
                    ElseIf blnIsDirectory OrElse FTPProps.extFileInfo IsNot Nothing AndAlso FTPProps.extFileInfo.FileType <> clsFTPWebDav.ExtFileInfo.ExtFileType.Normal Then
                        gStatus = "clsPictureFTPListview.InsertLVItemFTP InsertDirectory"
                        ' Directory names matching RegExBak are dropped; the function returns
                        ' Nothing for them.
                        If RegExBak.IsMatch(strName) Then Exit Function

                        myItem = New FTPLVItem(strName)
                        SetLVItemProps(myItem, Nothing, Nothing, 0, FullFilePath, -1, True, False)
                        lvItem = CType(myItem, FTPLVItem)
                        lvItem.FTPProps = FTPProps
                        myItem.Name = FullFilePath
                        Try
                            ' Folders that hold pictures get index -1 when folder preview is on,
                            ' leaving them without a list image; that is the case the visible-draw
                            ' check further down acts on. Every other case, including an exception
                            ' while reading hasPictureFiles, uses index 0.
                            If FTPProps.hasPictureFiles = True Then
                                If _blnFolderPreview Then
                                    myItem.ImageIndex = -1
                                Else
                                    myItem.ImageIndex = 0
                                End If
                            Else
                                myItem.ImageIndex = 0
                            End If
                        Catch
                            myItem.ImageIndex = 0
                        End Try
                        AddLVSubItems(myItem, Nothing)
                        SetLVToolTipText(myItem)

                        If Me.VirtualMode Then
                            _myCache.Add(myItem)
                            If UpdateVCache Then Me.VirtualListSize = _myCache.Count
                        Else
                            Me.Items.Add(myItem)
                        End If
                        ' Folders are drawn at once only when they were left at -1 for a preview,
                        ' the caller asked for it, scroll loading is off and the item is on
                        ' screen; in virtual mode only _Scroll is reset.
                        If blnLoadIfvisible AndAlso _LoadPicsOnScroll = False AndAlso
                               myItem.ImageIndex = -1 Then
                            If Me.ClientRectangle.IntersectsWith(myItem.Bounds) Then
                                _Scroll = -1
                                If Me.VirtualMode = False Then Me.DrawLVItem(myItem, False, False)
                            End If
                        End If
                    Else
                        '---------------other files evtl arw etc....--------------------
                        If LargeImage IsNot Nothing Then
                            ' Files that are neither pictures nor directories are added only when
                            ' the caller supplies a large image; the image index is set only if a
                            ' small image comes with it.
                            myItem = New FTPLVItem(strName)
                            lvItem = CType(myItem, FTPLVItem)
                            lvItem.FTPProps = FTPProps
                            SetLVItemProps(myItem, Nothing, Nothing, 0, FullFilePath, -1, False, False)
                            myItem.Name = FullFilePath
                            If LargeImage IsNot Nothing AndAlso SmallImage IsNot Nothing Then
                                LargeImageList.Images.Add(LargeImage)
                                SmallImageList.Images.Add(SmallImage)
                                myItem.ImageIndex = LargeImageList.Images.Count - 1
                            End If
                            AddLVSubItems(myItem, Nothing)
                            SetLVToolTipText(myItem)
                            If Me.VirtualMode Then
                                _myCache.Add(myItem)
                                If UpdateVCache Then Me.VirtualListSize = _myCache.Count
                            Else
                                Me.Items.Add(myItem)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Errors are passed to HandleError and the function still returns whatever
                    ' myItem holds at that point.
                    HandleError(ex, "")
                End Try
            End If
        End If
        Return myItem
    End Function

    ''' <summary>
    ''' add Ftp Listviwesubitems
    ''' </summary>
    ''' <param name="LVItem"></param>
    ''' <param name="fsi"></param>
    ''' <remarks></remarks>
    Public Overrides Sub AddLVSubItems(ByRef LVItem As ListViewItem, ByVal fsi As IO.FileInfo)
        ' Only FTPLVItem instances are handled here; any other item goes to the base
        ' implementation with the given FileInfo.
        If TypeOf LVItem Is FTPLVItem Then
            Dim ftpItem As FTPLVItem = CType(LVItem, FTPLVItem)
            Dim strName As String = ftpItem.FTPProps.File
            ' An item that already has more than the name column is left alone, so repeated calls
            ' do not add columns twice.
            If ftpItem.SubItems.Count > 1 Then Exit Sub
            ' Only entries with a file name get extra columns; folder entries keep just the name
            ' column. The columns are added in the order size, an empty column, date, another
            ' empty column and dimensions, each with a Tag holding the raw value.
            If String.IsNullOrEmpty(strName) = False Then
                Dim mySubItem As ListViewItem.ListViewSubItem
                Dim height As Long
                Dim width As Long
                If ftpItem.FTPProps.extFileInfo IsNot Nothing Then
                    Dim Size As Int64 = ftpItem.FTPProps.extFileInfo.Size
                    ' Sizes above 1 MiB are shown in MB, anything else in KB. For example,
                    ' 2,621,440 bytes / 1,048,576 = 2.5, giving "2.5MB". 512 bytes gives 0.5,
                    ' which the "#,###.0" pattern shows as ".5KB" because "#" drops the leading
                    ' zero.
                    mySubItem = LVItem.SubItems.Add(If(Size > 1024 ^ 2, (Size / (1024 ^ 2)).ToString("#,###.0\M\B"), (Size / 1024).ToString("#,###.0\K\B")))
                    mySubItem.Tag = Size
                    mySubItem = LVItem.SubItems.Add("")
                    mySubItem.Tag = 0
                    ' Keeps the earliest and latest dates seen across all loaded entries; an unset
                    ' value (the Date default) is replaced by the first date.
                    If _minCreateDate = Nothing OrElse
                        ftpItem.FTPProps.extFileInfo.Date < _minCreateDate Then _minCreateDate = ftpItem.FTPProps.extFileInfo.Date
                    If _maxCreateDate = Nothing OrElse
                        ftpItem.FTPProps.extFileInfo.Date > _maxCreateDate Then _maxCreateDate = ftpItem.FTPProps.extFileInfo.Date
                    mySubItem = LVItem.SubItems.Add(ftpItem.FTPProps.extFileInfo.Date.ToString)
                    mySubItem.Tag = ftpItem.FTPProps.extFileInfo.Date

                    mySubItem = LVItem.SubItems.Add("")
                    mySubItem.Tag = 0
                Else
                    ' Without listing info, three empty columns tagged 0 keep the dimensions
                    ' column in the same position as for items that have info.
                    mySubItem = LVItem.SubItems.Add("")
                    mySubItem.Tag = 0
                    mySubItem = LVItem.SubItems.Add("")
                    mySubItem.Tag = 0
                    mySubItem = LVItem.SubItems.Add("")
                    mySubItem.Tag = 0
                End If

                ' Dimensions come from FTPProps and are shown as width "X" height, for example
                ' "0X0" when they are unknown; the Tag keeps a Size value.
                width = ftpItem.FTPProps.imgWidth
                height = ftpItem.FTPProps.imgHeight


                mySubItem = LVItem.SubItems.Add(CInt(width) & "X" & CInt(height))

                mySubItem.Tag = New Size(width, height)
            End If
        Else
            MyBase.AddLVSubItems(LVItem, fsi)
        End If
    End Sub

    Public Overrides Property SelImagePath As String
        Get
            Return _SelImagePath
        End Get
        Set(ByVal value As String)
            ' Empty values are ignored; _SelImagePath changes only inside SetSelImagePath, and
            ' only when the item is found.
            If String.IsNullOrEmpty(value) = False Then
                SetSelImagePath(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' When no FTPProps is set the base selection logic runs first, and the lookup below still
    ''' follows.
    ''' </summary>
    Private Shadows Sub SetSelImagePath(ByVal value As String)
        gStatus = "clsPictureFTPListview.SetSelImagePath path: " & value
        If FTPProps Is Nothing Then
            MyBase.SetSelImagePath(value)
        End If
        ' Marshals to the UI thread when called from a worker thread, passing the same path.
        If Me.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf SetSelImagePath)
            Me.Invoke(d, New Object() {value})
        Else
            ' Virtual item drawing is held off while the item is fetched by key and turned back on
            ' right after.
            _blnDontDrawVirtualLVItem = True
            If Me.VirtualMode Then
                ' In virtual mode the key is checked in MyCache before fetching, and an unknown
                ' key gives Nothing. In normal mode Items is indexed directly by key.
                If MyCache.Contains(value) Then
                    _SelLVItem = Me.Items(value)
                Else
                    _SelLVItem = Nothing
                End If
            Else
                _SelLVItem = Me.Items(value)
            End If
            _blnDontDrawVirtualLVItem = False
            ' Only when an item is found is it selected, scrolled into view and stored as the new
            ' path; an unknown path leaves the previous selection path as it was.
            If _SelLVItem IsNot Nothing Then
                _SelLVItem.Selected = True
                If Me.VirtualMode Then
                    _SelLVItem.EnsureVisible()
                    If _SelLVItem.Index > -1 Then
                        Me.RedrawItems(_SelLVItem.Index, _SelLVItem.Index, False)
                    End If
                Else
                    _SelLVItem.EnsureVisible()
                End If
                _SelImagePath = value
                OnScrollFinished(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The VirtualMode argument 2 means keep the current mode; any other value is turned into a
    ''' Boolean and applied. KeepAlive is forced on for the load and put back in Finally.
    ''' </summary>
    Public Overridable Sub LoadFTPDir(ByVal ftpProps As clsFTPWebDav.FTPProps, ByVal ShowSubFolders As Boolean, Optional ByVal VirtualMode As SByte = 2)
        Dim intCount As Integer
        gblnDontSelectFocus = True
        gBLNEsc = False
        gStatus = "clsPictureFTPListview LoadFTPDIR Start"
        Dim blnKeepAlive As Boolean = clsFTPWebDav.KeepAlive
        clsFTPWebDav.KeepAlive = True
        Dim arrDirList As String()
        Dim extInfo As clsFTPWebDav.ExtFileInfo
        Dim newProps As clsFTPWebDav.FTPProps
        Try
            Me.Cursor = Cursors.WaitCursor
            Me.ShowSubFolders = ShowSubFolders
            RaiseEvent EnableMenus(Me, New EnableMenusEventArgs(False))
            ' The scroll-finished handling, drawing and visibility are switched off for the bulk
            ' load. Finally turns them back on in every case, including an abort or an error.
            _blnDontCallOnScrollFinished = True
            Me.BeginUpdate()
            Me.Visible = False
            ColSelected.Clear()
            If Me.VirtualMode = False Then
                Me.Items.Clear()
            Else
                Me.Items.Clear()
                Me.VirtualListSize = 0
                MyCache.Clear()
            End If
            If ftpProps IsNot Nothing Then
                If VirtualMode <> 2 Then
                    Me.VirtualMode = CBool(VirtualMode)
                End If
                ' _Path must be set before any InsertLVItem call, since InsertLVItem rejects
                ' entries whose server path does not match it.
                _Path = ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString()
                ' The tree view gets the folder only when its selected node is not already this
                ' path.
                If tvFTP.SelectedNode IsNot Nothing AndAlso tvFTP.SelectedNode.Name <> path Then
                    tvFTP.InsertFTPDir(ftpProps, False)
                End If
                ' The first time the FTP context menu is put on, the previous menu is remembered,
                ' and the edit menu items are rebuilt for the newly selected menu.
                If Me.ContextMenuStrip Is Nothing OrElse Me.ContextMenuStrip IsNot CMnuPPFTPListview Then
                    If _lastContextMenu Is Nothing Then
                        _lastContextMenu = Me.ContextMenuStrip
                    End If
                    If _EditMenu IsNot Nothing Then
                        If SelectedContextMenu IsNot Nothing Then
                            gStatus = "clsPictureFTPListview LoadFTPDIR InitCMenu"
                            InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
                        End If
                        SelectedContextMenu = CMnuPPFTPListview
                    End If
                    Me.ContextMenuStrip = CMnuPPFTPListview
                End If
                RaiseEvent LoadingFTPFolder(Me, New FTPLoadingEventArgs(ftpProps))
                InitImageLists()
                ' Sorting is turned off during the load so that each Add is not re-sorted; a
                ' single Sort runs once all entries are in.
                Me.Sorting = SortOrder.None
                _isLoading = True
                Me.ListViewItemSorter = Nothing
                _FTPProps = ftpProps
                arrDirList = ListDirectoryDetails(ftpProps)
                If arrDirList IsNot Nothing Then
                    gStatus = "clsPictureFTPListview LoadFTPDIRNumber of Directories: " & arrDirList.Length
                    If StatusProgressbar IsNot Nothing Then
                        ' The progress maximum counts unsaved, checked and listing lines together;
                        ' for example 3 unsaved, 2 checked and 40 lines gives 45. LoadUnsaved,
                        ' LoadChecked and the loop each step it by one per entry.
                        intCount += colUnsavedItems.Count
                        intCount += ColChecked.Count
                        StatusProgressbar.Maximum = intCount + arrDirList.Length
                        StatusProgressbar.Value = 0
                        StatusProgressbar.Visible = True
                    End If
                    ' Unsaved and checked items are loaded before the listing, so InsertLVItem can
                    ' find and skip their keys.
                    LoadUnsaved()
                    LoadChecked()
                    gStatus = "clsPictureFTPListview LoadFTPDIR Loading Pictures"
                    For Each strLine As String In arrDirList
                        If StatusProgressbar IsNot Nothing Then
                            StatusProgressbar.Value += 1
                        End If
                        ' Lines matching RegExTotal are skipped; every other line is parsed into
                        ' an ExtFileInfo.
                        If RegExTotal.Match(strLine).Success = False Then
                            extInfo = New clsFTPWebDav.ExtFileInfo(strLine)
                            ' Folders are listed only when ShowSubFolders is on, and names
                            ' starting with "." are always skipped.
                            If Me.ShowSubFolders OrElse extInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.Normal Then
                                If extInfo.Name.Substring(0, 1) <> "." Then
                                    If extInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.Normal Then
                                        ' Files keep the parent's server URI and folder and carry
                                        ' their name as File. Folders get a new server URI ending
                                        ' in "/" plus the parent folder, and their own name
                                        ' becomes the Folder.
                                        newProps = New clsFTPWebDav.FTPProps(ftpProps.ServerUri, extInfo.Name, ftpProps.Folder, ftpProps.Credentials, ftpProps.Passive, ftpProps.ReadOnly, extInfo)
                                    Else
                                        newProps = New clsFTPWebDav.FTPProps(CreateNewURI(ftpProps.ServerUri, "/" & ftpProps.Folder), "", extInfo.Name, ftpProps.Credentials, ftpProps.Passive, ftpProps.ReadOnly, extInfo)
                                    End If
                                    ' Each entry is inserted unsorted with no image; setting
                                    ' gBLNEsc during the load stops the loop after the current
                                    ' entry.
                                    Me.InsertLVItem(newProps, False, True, False, Nothing, Nothing, False, False)
                                    If gBLNEsc Then
                                        gBLNEsc = False
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If StatusProgressbar IsNot Nothing Then
                        StatusProgressbar.Visible = False
                    End If
                    _isLoading = False
                    Me.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
                    ' Columns are sized and the list is sorted once, by the last sort column,
                    ' after all entries are in.
                    Sort(LastSortColumn, True)
                    DoEvents(0)
                    ' If _FTPProps was cleared during the load, the passed properties are stored
                    ' again.
                    If _FTPProps Is Nothing Then
                        If ftpProps Is Nothing Then
                            Throw New ApplicationException("FTPProps is nothing!")
                        End If
                        _FTPProps = ftpProps
                    End If
                End If
            End If
        Catch ex As UnauthorizedAccessException
            MsgBox(ex.Message)
        Catch ex As Exception
            HandleError(ex, "ucPictureListview.LoadListView")
        Finally
            gStatus = "clsPictureFTPListview LoadFTPDIR Finally"
            ' In virtual mode the list size is synced to the cache count even when the load
            ' failed.
            If Me.VirtualMode Then
                Me.VirtualListSize = MyCache.Count
            End If
            Me.Visible = True
            Me.EndUpdate()
            Me.Cursor = Cursors.Default
            If StatusProgressbar IsNot Nothing Then
                StatusProgressbar.Visible = False
            End If
            RaiseEvent EnableMenus(Me, New EnableMenusEventArgs(True))
            blnESC = False
            gBLNEsc = False
            _isLoading = False
            gblnDontSelectFocus = False
            _blnDontCallOnScrollFinished = False
            ' If KeepAlive was off before the load, it is restored and one more ListDirectory call
            ' is made with it off; any error from that call is ignored.
            If blnKeepAlive = False Then
                clsFTPWebDav.KeepAlive = blnKeepAlive
                Try
                    ListDirectory(_FTPProps)
                Catch
                End Try
            End If
        End Try
        ' Runs after the flags are cleared so that visible items start loading their pictures.
        OnScrollFinished(False)
    End Sub

    ''' <summary>
    ''' Puts back the items from colUnsavedItems and marks them Cyan. An item with no name or text
    ''' is rebuilt through RestoreLVItemFromChecked; in non-virtual mode only items that were not
    ''' rebuilt are added here, and only if they are not already present.
    ''' </summary>
    Private Sub LoadUnsaved()
        gStatus = "clsPictureFTPListview LoadUnsaved Start"
        Dim myItem As ListViewItem
        For Each chkItem As clsCol.CheckedItem In colUnsavedItems
            Dim blnRestored As Boolean = False
            If blnESC Then Exit For
            If gBLNEsc Then Exit Sub
            myItem = chkItem.lvItem
            If String.IsNullOrEmpty(myItem.Name) OrElse String.IsNullOrEmpty(myItem.Text) Then
                blnRestored = True
                myItem = RestoreLVItemFromChecked(chkItem, False)
            End If
            ' Saved images are appended to both lists together so the shared index stays valid;
            ' items without saved images get -1.
            If chkItem.largeImage IsNot Nothing AndAlso chkItem.smallImage IsNot Nothing Then
                Me.LargeImageList.Images.Add(chkItem.largeImage)
                Me.SmallImageList.Images.Add(chkItem.smallImage)
                myItem.ImageIndex = Me.LargeImageList.Images.Count - 1
            Else
                myItem.ImageIndex = -1
            End If
            If Me.VirtualMode = False Then
                If blnRestored = False Then
                    If Me.Items.Contains(myItem) = False Then
                        Me.Items.Add(myItem)
                    End If
                End If
            ElseIf MyCache.Contains(myItem) = False Then
                MyCache.Add(myItem)
            End If
            myItem.BackColor = Drawing.Color.Cyan
            If StatusProgressbar IsNot Nothing Then
                StatusProgressbar.Value += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same as LoadUnsaved, but for ColChecked: rebuilt items are marked checked, only checked
    ''' items are added and colored Violet, and the progress bar counts every entry.
    ''' </summary>
    Private Sub LoadChecked()
        gStatus = "clsPictureFTPListview LoadChecked Start"
        Dim myItem As ListViewItem
        For Each chkItem As clsCol.CheckedItem In ColChecked
            Dim blnRestored As Boolean = False
            If blnESC Then Exit For
            If gBLNEsc Then Exit Sub
            myItem = chkItem.lvItem
            If String.IsNullOrEmpty(myItem.Name) OrElse String.IsNullOrEmpty(myItem.Text) Then
                blnRestored = True
                myItem = RestoreLVItemFromChecked(chkItem, True)
                myItem.Checked = True
            End If
            If chkItem.largeImage IsNot Nothing AndAlso chkItem.smallImage IsNot Nothing Then
                Me.LargeImageList.Images.Add(chkItem.largeImage)
                Me.SmallImageList.Images.Add(chkItem.smallImage)
                myItem.ImageIndex = Me.LargeImageList.Images.Count - 1
            Else
                myItem.ImageIndex = -1
            End If
            If myItem.Checked Then
                If Me.VirtualMode = False Then
                    If blnRestored = False Then
                        If Me.Items.Contains(myItem) = False Then
                            Me.Items.Add(myItem)
                        End If
                    End If
                ElseIf MyCache.Contains(myItem) = False Then
                    MyCache.Add(myItem)
                End If
                myItem.BackColor = Drawing.Color.Violet
            End If
            If StatusProgressbar IsNot Nothing Then
                StatusProgressbar.Value += 1
            End If
        Next
    End Sub

End Class
