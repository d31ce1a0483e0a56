' Shows the picture files (and, optionally, subfolders) of a remote FTP/WebDAV folder in the
' inherited picture list view. LoadFTPDir clears the view and fetches a detailed listing. It
' re-adds unsaved and checked items, then turns each listing line into an ExtFileInfo and FTPProps
' and passes it to InsertLVItem. InsertLVItem filters entries, places each one either in Items or,
' in virtual mode, in the _myCache list, and fills its columns through AddLVSubItems.
' SetSelImagePath selects an item by the full-URI key that InsertLVItem stores in Name. Both
' InsertLVItem and SetSelImagePath re-invoke themselves on the UI thread when called from another
' thread.
Imports PictureListView
Imports LibBrabeTro.clsGrafics
Imports System.IO
Imports LibBrabeTro
Imports LibBrabeTro.clsFTPWebDav
Imports prjFTP.clsFTPFolderTreeview
Partial Public Class clsPictureFTPListview
    Inherits ucPictureListview

#Region " Component Designer generated code "


#End Region
#Region " Variables "

#End Region
#Region " Properties "
    ''' <summary>
    ''' Returns the new item, or Nothing when the entry is filtered out, already present, outside
    ''' the current folder, or when an error is caught. Existing items are refreshed instead of
    ''' duplicated.
    ''' </summary>
    Public Overloads Function InsertLVItem(ByVal FTPProps As FTPProps, Optional ByVal sort As Boolean = False, Optional ByVal UpdateVCache As Boolean = True, Optional ByVal blnLoadIfvisible As Boolean = False, Optional ByRef LargeImage As Image = Nothing, Optional ByRef SmallImage As Image = Nothing, Optional ByVal blnIsDirectory As Boolean = False, Optional ByVal blnIsFile As Boolean = False) As ListViewItem
        Dim i As Integer
        Dim blnInserted As Boolean
        gStatus = "clsPictureFTPListview.InsertLVItemFTP Start"
        ' Each extension is followed by "." so that the test at the filter can search for FileExt
        ' & ".". For example ".png" becomes ".png.", which is found, while ".pn" becomes ".pn.",
        ' which is not. The final "." lets the last extension match too, including anything
        ' appended from _RawExtension when _ShowRaw is set.
        Dim sPicExt As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(_ShowRaw, _RawExtension, "") & "."
        InsertLVItem = Nothing
        Dim newFTPLVItem As FTPLVItem = Nothing
        Dim ItemPath As String
        ItemPath = FTPProps.FullUri.ToString
        ' Only entries whose server URI, or server URI joined with the folder, equals the current
        ' path (ignoring a trailing slash) are inserted. Anything else falls through and returns
        ' Nothing.
        If RemoveLastSlash(FTPProps.ServerUri.ToString) = RemoveLastSlash(path) OrElse RemoveLastSlash(CreateNewURI(FTPProps.ServerUri, FTPProps.Folder).ToString) = RemoveLastSlash(path) Then

            ' Without extended file info the size is 0, which later rejects the entry in the file
            ' branch.
            Dim lngSize As Long = If(FTPProps.extFileInfo IsNot Nothing, FTPProps.extFileInfo.Size, 0)
            Dim FileNamex As String = FTPProps.File
            If String.IsNullOrEmpty(FileNamex) Then
                FileNamex = FTPProps.Folder
            End If
            If String.IsNullOrEmpty(FileNamex) Then
                Dim PosLastSlash As Integer = FTPProps.ServerUri.ToString.LastIndexOf("/")
                If PosLastSlash <> -1 Then
                    FileNamex = FTPProps.ServerUri.ToString.Substring(PosLastSlash + 1)
                End If
            End If
            ' When called off the UI thread, only FTPProps and sort are passed on to the
            ' marshalled call, so the remaining arguments take their defaults there.
            If Me.InvokeRequired Then
                Dim d As New InsertFTPLVItemCallback(AddressOf InsertLVItem)
                Return CType(Me.Invoke(d, New Object() {FTPProps, sort}), ListViewItem)
            Else
                Try

                    ' AndAlso binds tighter than OrElse, so this reads (not directory and file
                    ' flag) or (ext info says file). A file type in extFileInfo therefore wins
                    ' even when blnIsDirectory is True.
                    If Not blnIsDirectory AndAlso blnIsFile OrElse (FTPProps.extFileInfo IsNot Nothing AndAlso FTPProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.file) Then
                        Dim FileExt As String = System.IO.Path.GetExtension(FileNamex).ToLower
                        ' Exit Try leaves with Nothing for thumbnails, extensionless names,
                        ' non-picture extensions and zero or unknown sizes.
                        If ClsGlobal.RegExThumb.IsMatch(ItemPath) OrElse String.IsNullOrEmpty(FileExt) OrElse sPicExt.IndexOf(FileExt & ".") = -1 OrElse lngSize <= 0 Then Exit Try
                        ' A new item is created only when its key is absent: from Items and the
                        ' checked keys in normal mode, or from the cache and the selected keys in
                        ' virtual mode. Otherwise the branch below refreshes the existing item.
                        If Not VirtualMode AndAlso Not Items.ContainsKey(ItemPath) AndAlso (_colChecked.Count = 0 OrElse Not _colChecked.Contains(ItemPath)) OrElse (VirtualMode AndAlso Not myCache.Contains(ItemPath) AndAlso (_colSelected.Count = 0 OrElse Not _colSelected.Contains(ItemPath))) Then
                            SetStatusLabel(ClsGlobal.GetLang("Insert", "Füge ein", "general") & " " & ItemPath)
                            newFTPLVItem = New FTPLVItem(FileNamex)
                            InsertLVItem = newFTPLVItem
                            SetLVItemProps(newFTPLVItem, Nothing, New Size(0, 0), lngSize, ItemPath, -1, False, True)
                            newFTPLVItem.FTPProps = FTPProps
                            ' The full URI is the key used by Items.ContainsKey, myCache.Contains
                            ' and the lookup in SetSelImagePath.
                            newFTPLVItem.Name = ItemPath
                            If Not sort Then
                                If VirtualMode Then
                                    _myCache.Add(newFTPLVItem)
                                Else
                                    Items.Add(newFTPLVItem)
                                End If
                            Else
                                If VirtualMode Then
                                    ' Linear scan for the first cached item whose text compares
                                    ' greater than the new name, so that the new item goes before
                                    ' it. For example, with "a.jpg" and "c.jpg" and a new "b.jpg",
                                    ' the scan stops at i = 1. If no item is greater, the new item
                                    ' is appended.
                                    For i = 0 To _myCache.Count - 1
                                        If _myCache.Item(i).Text > FileNamex Then
                                            blnInserted = True
                                            Exit For
                                        End If
                                    Next i
                                    If blnInserted Then
                                        _myCache.Insert(i, newFTPLVItem)
                                    Else
                                        _myCache.Add(newFTPLVItem)
                                    End If
                                    ' Only a sorted virtual insert that lands on screen is
                                    ' redrawn. Appends in the unsorted path leave VirtualListSize
                                    ' to the caller, for example the Finally block of LoadFTPDir.
                                    If newFTPLVItem.Bounds.IntersectsWith(ClientRectangle) Then
                                        RedrawItems(newFTPLVItem.Index, newFTPLVItem.Index, False)
                                    End If
                                    ' The virtual list size is raised only when UpdateVCache is
                                    ' set, letting bulk callers defer it.
                                    If UpdateVCache Then VirtualListSize = _myCache.Count
                                Else
                                    For i = 0 To Items.Count - 1
                                        If Items.Item(i).Text > FileNamex Then
                                            blnInserted = True
                                            Exit For
                                        End If
                                    Next i
                                    If blnInserted Then
                                        Items.Insert(i, newFTPLVItem)
                                        ' With load-on-scroll the single row is redrawn; otherwise
                                        ' the scroll-finished handler is run directly.
                                        If _LoadPicsOnScroll Then
                                            RedrawItems(newFTPLVItem.Index, newFTPLVItem.Index, False)
                                        Else
                                            OnScrollFinished(False)
                                        End If
                                    Else
                                        Items.Add(newFTPLVItem)
                                        If _LoadPicsOnScroll Then
                                            RedrawItems(newFTPLVItem.Index, newFTPLVItem.Index, False)
                                        Else
                                            OnScrollFinished(False)
                                        End If
                                    End If
                                End If
                            End If
                            ' Both images are appended together, so the last index is the same in
                            ' both lists; ImageIndex applies to the large and small lists alike.
                            If LargeImage IsNot Nothing AndAlso SmallImage IsNot Nothing Then
                                LargeImageList.Images.Add(LargeImage)
                                SmallImageList.Images.Add(SmallImage)
                                newFTPLVItem.ImageIndex = LargeImageList.Images.Count - 1
                            End If
                            AddLVSubItems(newFTPLVItem)

                            SetLVToolTipText(newFTPLVItem)
                            ' Draws the picture immediately only when the caller asked for it,
                            ' pictures are not loaded on scroll, and the row is visible. _Scroll
                            ' is set to -1 before the draw.
                            If blnLoadIfvisible AndAlso Not _LoadPicsOnScroll AndAlso ClientRectangle.IntersectsWith(newFTPLVItem.Bounds) Then
                                _Scroll = -1
                                Me.DrawLVItem(newFTPLVItem, False, False)
                            End If
                        Else
                            If Not String.IsNullOrEmpty(ItemPath) Then
                                ' A filtered file that is already listed is updated in place
                                ' instead.
                                If Not VirtualMode AndAlso Items.ContainsKey(ItemPath) OrElse VirtualMode AndAlso myCache.Contains(ItemPath) Then
                                    UpdateLVItem(FTPProps, "", False, False)
                                End If

                            End If

                        End If

                    ElseIf blnIsDirectory OrElse (FTPProps.extFileInfo IsNot Nothing AndAlso Not FTPProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.file) Then
                        gStatus = "clsPictureFTPListview.InsertLVItemFTP InsertDirectory"
                        ' Folder names matching RegExBak are skipped.
                        If ClsGlobal.RegExBak.IsMatch(FileNamex) Then Exit Try
                        newFTPLVItem = New FTPLVItem(FileNamex)
                        InsertLVItem = newFTPLVItem
                        SetLVItemProps(newFTPLVItem, Nothing, New Size(0, 0), 0, ItemPath, -1, True, False)
                        newFTPLVItem.FTPProps = FTPProps
                        newFTPLVItem.Name = ItemPath
                        Try
                            ' Image index 0 is used normally. It is -1 when the folder holds
                            ' pictures and folder preview is on, and that -1 is what enables the
                            ' immediate draw below. If hasPictureFiles throws, the index falls
                            ' back to 0.
                            newFTPLVItem.ImageIndex = If(FTPProps.hasPictureFiles, If(_blnFolderPreview, -1, 0), 0)
                        Catch
                            newFTPLVItem.ImageIndex = 0
                        End Try
                        AddLVSubItems(newFTPLVItem)
                        SetLVToolTipText(newFTPLVItem)
                        ' Folders are always appended, whatever the sort flag.
                        If VirtualMode Then
                            _myCache.Add(newFTPLVItem)
                        Else
                            Items.Add(newFTPLVItem)
                        End If
                        If blnLoadIfvisible AndAlso Not _LoadPicsOnScroll AndAlso newFTPLVItem.ImageIndex = -1 AndAlso ClientRectangle.IntersectsWith(newFTPLVItem.Bounds) Then
                            _Scroll = -1
                            Me.DrawLVItem(newFTPLVItem, False, False)
                        End If
                    Else ' just created .file because webdav servers don't show files

                        ' Entries with no file info and no type flags are shown only when the
                        ' caller supplies an image; otherwise nothing is inserted.
                        If LargeImage IsNot Nothing Then

                            newFTPLVItem = New FTPLVItem(FileNamex)
                            InsertLVItem = newFTPLVItem
                            newFTPLVItem.FTPProps = FTPProps
                            SetLVItemProps(newFTPLVItem, Nothing, New Size(0, 0), 0, ItemPath, -1, False, False)
                            newFTPLVItem.Name = ItemPath

                            If LargeImage IsNot Nothing AndAlso SmallImage IsNot Nothing Then
                                LargeImageList.Images.Add(LargeImage)
                                SmallImageList.Images.Add(SmallImage)
                                newFTPLVItem.ImageIndex = LargeImageList.Images.Count - 1
                            End If 'If LargeImage IsNot Nothing AndAlso SmallImage IsNot Nothing Then

                            AddLVSubItems(newFTPLVItem)
                            SetLVToolTipText(newFTPLVItem)
                            If VirtualMode Then
                                _myCache.Add(newFTPLVItem)
                            Else
                                Items.Add(newFTPLVItem)
                            End If

                        End If ' If LargeImage IsNot Nothing Then

                    End If
                Catch ex As Exception
                    ' The return value was assigned right after construction, so an exception in a
                    ' later step still returns the partly set up item.
                    HandleError(ex, "")
                End Try
            End If 'If Me.InvokeRequired Then

        End If
    End Function 'InsertLVItem

    ''' <summary>
    ''' Runs only once per FTP item: a ListViewItem always has one subitem for its text, so a count
    ''' above 1 means the columns already exist. Items without a file name (folders) get no extra
    ''' columns. With file info, size, an empty column, the date, another empty column and the
    ''' dimensions are added. Without it, three empty placeholders come before the dimensions.
    ''' </summary>
    Public Overrides Sub AddLVSubItems(ByRef LVItem As ListViewItem)
        If TypeOf (LVItem) Is FTPLVItem Then
            Dim ftpItem As FTPLVItem = DirectCast(LVItem, FTPLVItem)
            Dim strFile As String = ftpItem.FTPProps.File
            If Not ftpItem.SubItems.Count > 1 AndAlso Not String.IsNullOrEmpty(strFile) Then
                Dim tmpSbI As ListViewItem.ListViewSubItem
                Dim tmpExtFileInfo As clsFTPWebDav.ExtFileInfo = ftpItem.FTPProps.extFileInfo
                If tmpExtFileInfo IsNot Nothing Then
                    Dim newSize As Long = tmpExtFileInfo.Size
                    ' Sizes above 1 MiB are shown in MB, otherwise in KB; \M\B and \K\B are
                    ' literal letters. For example, 3,145,728 bytes gives "3.0000MB" and 512 bytes
                    ' gives ".5000KB", because # drops the leading zero.
                    tmpSbI = LVItem.SubItems.Add(If(newSize > 1024 * 1024, (newSize / (1024 * 1024)).ToString("#,###.0000\M\B"), (newSize / 1024).ToString("#,###.0000\K\B")))
                    ' The raw byte count is kept in Tag next to the formatted text.
                    tmpSbI.Tag = newSize
                    tmpSbI = LVItem.SubItems.Add("")
                    tmpSbI.Tag = 0
                    ' Widens the date range seen so far; Date.MinValue means no date has been
                    ' recorded yet.
                    If _minCreateDate = Date.MinValue OrElse ftpItem.FTPProps.extFileInfo.Date < _minCreateDate Then _minCreateDate = ftpItem.FTPProps.extFileInfo.Date
                    If _maxCreateDate = Date.MinValue OrElse ftpItem.FTPProps.extFileInfo.Date > _maxCreateDate Then _maxCreateDate = ftpItem.FTPProps.extFileInfo.Date
                    tmpSbI = LVItem.SubItems.Add(ftpItem.FTPProps.extFileInfo.Date.ToString)
                    tmpSbI.Tag = ftpItem.FTPProps.extFileInfo.Date
                    tmpSbI = LVItem.SubItems.Add("")
                    tmpSbI.Tag = 0
                Else
                    tmpSbI = LVItem.SubItems.Add("")
                    tmpSbI.Tag = 0
                    tmpSbI = LVItem.SubItems.Add("")
                    tmpSbI.Tag = 0
                    tmpSbI = LVItem.SubItems.Add("")
                    tmpSbI.Tag = 0

                End If
                Dim imgWidth As Long = ftpItem.FTPProps.imgWidth
                Dim imgHeight As Long = ftpItem.FTPProps.imgHeight
                ' Dimensions are shown as "WxH" text, with a Size in Tag.
                tmpSbI = LVItem.SubItems.Add(CInt(imgWidth) & "X" & CInt(imgHeight))
                tmpSbI.Tag = New Size(CInt(imgWidth), CInt(imgHeight))

            End If
        Else
            ' Items that are not FTP items use the base column layout.
            MyBase.AddLVSubItems(LVItem)
        End If
    End Sub 'AddLVSubItems

    ''' <summary>
    ''' Empty values are ignored by the setter. The getter returns the last path that was actually
    ''' found and selected.
    ''' </summary>
    Public Overrides Property SelImagePath() As String
        Get
            Return _SelImagePath
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then SetSelImagePath(value)
        End Set
    End Property 'SelImagePath
    ''' <summary>
    ''' When no FTP folder is loaded, the base selection runs first, and the FTP lookup below still
    ''' runs afterwards.
    ''' </summary>
    Private Overloads Sub SetSelImagePath(ByVal value As String)
        gStatus = "clsPictureFTPListview.SetSelImagePath path: " & value
        If FTPProps Is Nothing Then
            MyBase.SetSelImagePath(value)
        End If

        If Me.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf SetSelImagePath)
            Me.Invoke(d, New Object() {value})
        Else
            ' The flag is held True only while the item is looked up by key.
            _blnDontDrawVirtualLVItem = True
            If VirtualMode Then
                ' In virtual mode a key missing from the cache yields no selection and leaves
                ' _SelImagePath unchanged.
                If myCache.Contains(value) Then
                    _SelLVItem = Items.Item(value)
                Else
                    _SelLVItem = Nothing
                End If
            Else
                ' The string indexer of the item collection returns Nothing for an unknown key, so
                ' nothing is selected.
                _SelLVItem = Items.Item(value)
            End If
            _blnDontDrawVirtualLVItem = False
            If _SelLVItem IsNot Nothing Then
                _SelLVItem.Selected = True
                If VirtualMode Then
                    _SelLVItem.EnsureVisible()
                    ' Only a valid index is redrawn.
                    If _SelLVItem.Index > -1 Then RedrawItems(_SelLVItem.Index, _SelLVItem.Index, False)
                Else
                    _SelLVItem.EnsureVisible()
                End If
                _SelImagePath = value
                OnScrollFinished(False)
            End If
        End If
    End Sub 'SetSelImagePath
#End Region
#Region " Functions and Methods "

    ''' <summary>
    ''' The SByte parameter shadows the property: 2 keeps the current mode, 0 switches to normal
    ''' mode, and any other value switches to virtual mode. The clearing below therefore uses the
    ''' old mode, because it runs before the switch.
    ''' </summary>
    Public Overridable Sub LoadFTPDir(ByVal ftpProps As clsFTPWebDav.FTPProps, ByVal ShowSubFolders As Boolean, Optional ByVal VirtualMode As SByte = 2)
        gblnDontSelectFocus = True
        gBLNEsc = False
        gStatus = "clsPictureFTPListview LoadFTPDIR Start"
        ' KeepAlive is forced on for the whole load, and the caller's setting is restored in
        ' Finally.
        Dim alwaysAlive As Boolean = KeepAlive
        KeepAlive = True
        Dim arrEntries As String()
        Dim sfile, tmpFTPPath As String
        Dim tmpExtFileInfo As clsFTPWebDav.ExtFileInfo
        Dim tmpFTPProps As clsFTPWebDav.FTPProps
        Try

            Cursor = Cursors.WaitCursor
            Me.ShowSubFolders = ShowSubFolders
            RaiseEvent EnableMenus(Me, New EnableMenusEventArgs(False))
            ' Scroll handling, painting and visibility are suspended for the bulk insert, and all
            ' are restored in Finally.
            _blnDontCallOnScrollFinished = True
            BeginUpdate()
            Visible = False
            ColSelected.Clear() 'delete all Selected Pictures when new Folder is selected
            If Not Me.VirtualMode Then
                Items.Clear() 'Clear all Items

            Else
                Items.Clear()
                VirtualListSize = 0
                myCache.Clear()

            End If
            If Not ftpProps Is Nothing Then
                ' The current path is updated before inserting, so the folder test in InsertLVItem
                ' compares entries against this folder.
                _Path = ftpProps.FullUri.ToString()
                ' The folder tree is synced only when its selected node is a different folder.
                If Not tvFTP.SelectedNode Is Nothing AndAlso Not tvFTP.SelectedNode.Name = path Then
                    tvFTP.InsertFTPDir(ftpProps)
                End If
                If Not VirtualMode = 2 Then
                    If VirtualMode = 0 Then
                        Me.VirtualMode = False
                    Else
                        Me.VirtualMode = True
                    End If
                End If
                ' Switches to the FTP context menu. The first menu replaced is remembered once,
                ' and the edit menu is rebuilt from the menu in use before the switch.
                If ContextMenuStrip Is Nothing OrElse Not ContextMenuStrip Is CMnuPPFTPListview Then
                    If _lastContextMenu Is Nothing Then _lastContextMenu = ContextMenuStrip

                    If _EditMenu IsNot Nothing Then
                        If SelectedContextMenu IsNot Nothing Then
                            gStatus = "clsPictureFTPListview LoadFTPDIR InitCMenu"
                            InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
                        End If
                        SelectedContextMenu = CMnuPPFTPListview
                    End If
                    ContextMenuStrip = CMnuPPFTPListview

                End If
                RaiseEvent LoadingFTPFolder(Me, New FTPLoadingEventArgs(ftpProps))
                InitImageLists()
                ' Sorting is turned off during insertion so items stay in listing order. The
                ' stored sort is applied once after the loop.
                Sorting = SortOrder.None
                _isLoading = True
                ListViewItemSorter = Nothing

                _FTPProps = ftpProps
                ' When the listing returns Nothing, nothing is inserted and only the Finally
                ' cleanup runs.
                arrEntries = ListDirectoryDetails(ftpProps)
                If Not arrEntries Is Nothing Then
                    gStatus = "clsPictureFTPListview LoadFTPDIRNumber of Directories: " & arrEntries.Length

                    ' The bar maximum is unsaved + checked + listing lines, because each of the
                    ' three loops below steps it once per item.
                    If Not StatusProgressbar Is Nothing Then
                        Dim intMaximum As Integer
                        intMaximum += colUnsavedItems.Count
                        intMaximum += ColChecked.Count
                        StatusProgressbar.Maximum = intMaximum + arrEntries.Length
                        StatusProgressbar.Value = 0
                        StatusProgressbar.Visible = True
                    End If
                    LoadUnsaved()
                    LoadChecked()
                    gStatus = "clsPictureFTPListview LoadFTPDIR Loading Pictures"
                    For Each sfile In arrEntries

                        If Not StatusProgressbar Is Nothing Then StatusProgressbar.Value += 1
                        ' Listing lines matching RegExTotal are not entries and are skipped.
                        If Not RegExTotal.Match(sfile).Success Then

                            tmpExtFileInfo = New clsFTPWebDav.ExtFileInfo(sfile)
                            ' Folders appear only with ShowSubFolders, and names starting with "."
                            ' are hidden. An empty name would throw here and end the load through
                            ' the catch.
                            If Me.ShowSubFolders OrElse tmpExtFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.file Then
                                If Not tmpExtFileInfo.Name.Substring(0, 1) = "." Then
                                    ' Files keep the folder in Folder and their name in File.
                                    ' Folders get the parent folder joined onto the server URI,
                                    ' with their name as Folder and an empty File.
                                    If tmpExtFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.file Then
                                        tmpFTPPath = tmpExtFileInfo.Name
                                        tmpFTPProps = New clsFTPWebDav.FTPProps(ftpProps.ServerUri, tmpFTPPath, ftpProps.Folder, ftpProps.Credentials, ftpProps.Passive, ftpProps.ReadOnly, tmpExtFileInfo)
                                    Else
                                        tmpFTPPath = ""
                                        tmpFTPProps = New clsFTPWebDav.FTPProps(clsFTPWebDav.CreateNewURI(ftpProps.ServerUri, "/" & ftpProps.Folder), tmpFTPPath, tmpExtFileInfo.Name, ftpProps.Credentials, ftpProps.Passive, ftpProps.ReadOnly, tmpExtFileInfo)
                                    End If
                                    ' Called with defaults, so entries are appended unsorted and
                                    ' the ext info decides between the file and folder branches.
                                    InsertLVItem(tmpFTPProps)
                                    ' Esc ends the listing loop early but keeps what was already
                                    ' inserted.
                                    If gBLNEsc Then
                                        gBLNEsc = False
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next 'For Each sfile In arrEntries
                    If Not StatusProgressbar Is Nothing Then StatusProgressbar.Visible = False
                    _isLoading = False
                    Me.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
                    Sort(LastSortColumn, True)

                    DoEvents(0)
                    ' If _FTPProps was cleared while loading, it is set back to the folder just
                    ' loaded.
                    If _FTPProps Is Nothing Then
                        If ftpProps Is Nothing Then
                            Throw New ApplicationException("FTPProps is nothing!")
                        End If
                        _FTPProps = ftpProps
                    End If

                End If
            End If
        Catch ex As UnauthorizedAccessException
            ' Access-denied errors are only shown to the user; any other error goes to
            ' HandleError.
            MsgBox(ex.Message) ' bypass; forget it
        Catch ex As Exception
            HandleError(ex, "ucPictureListview.LoadListView")

        Finally
            gStatus = "clsPictureFTPListview LoadFTPDIR Finally"

            ' Brings the virtual list size up to date with every item appended to the cache during
            ' the load.
            If Me.VirtualMode Then
                VirtualListSize = myCache.Count
            End If
            Visible = True

            EndUpdate()
            Cursor = Cursors.Default
            If Not StatusProgressbar Is Nothing Then StatusProgressbar.Visible = False
            RaiseEvent EnableMenus(Me, New EnableMenusEventArgs(True))
            blnESC = False
            gBLNEsc = False
            _isLoading = False
            gblnDontSelectFocus = False
            _blnDontCallOnScrollFinished = False
            If Not alwaysAlive Then
                KeepAlive = alwaysAlive
                Try
                    ListDirectory(_FTPProps)
                Catch 'just execute ListDirectory. Exception does not matter. Every time ListDirectory is successfully used it sets _keepalive to True
                    ' This time we do not want that to happen and since we are in a finally block any exceptions thrown in try will not be processed anyway
                End Try
            End If

        End Try
        ' Runs after Finally has re-enabled scroll handling, also when the load failed.
        OnScrollFinished(False)
    End Sub ' LoadFTPDir

    ''' <summary>
    ''' Re-adds items held in colUnsavedItems and marks them cyan. blnESC stops the loop, while
    ''' gBLNEsc leaves the method at once.
    ''' </summary>
    Private Sub LoadUnsaved()
        gStatus = "clsPictureFTPListview LoadUnsaved Start"
        Dim blnSortError As Boolean
        For Each ci As clsCol.CheckedItem In colUnsavedItems
            blnSortError = False
            If blnESC Then Exit For
            If gBLNEsc Then Exit Sub
            Dim lvItem As ListViewItem = ci.lvItem
            ' Items that lost their name or text are rebuilt from the stored entry. In normal mode
            ' such rebuilt items are not added to Items; in virtual mode they go into the cache.
            If String.IsNullOrEmpty(lvItem.Name) OrElse String.IsNullOrEmpty(lvItem.Text) Then
                blnSortError = True
                lvItem = RestoreLVItemFromChecked(ci, False)
            End If
            Dim lvitem1 As FTPLVItem = TryCast(lvItem, FTPLVItem)

            ' Stored images are appended to both lists so the shared index matches; without them
            ' the item gets index -1.
            If ci.largeImage IsNot Nothing AndAlso ci.smallImage IsNot Nothing Then
                LargeImageList.Images.Add(ci.largeImage)
                SmallImageList.Images.Add(ci.smallImage)
                lvItem.ImageIndex = LargeImageList.Images.Count - 1
            Else
                lvItem.ImageIndex = -1
            End If
            If Not Me.VirtualMode Then
                If Not blnSortError Then
                    ' The Contains checks keep an item from being listed twice.
                    If Not Items.Contains(lvItem) Then Items.Add(lvItem)
                End If
            Else
                If Not myCache.Contains(lvItem) Then myCache.Add(lvItem)
            End If

            lvItem.BackColor = Color.Cyan
            If StatusProgressbar IsNot Nothing Then StatusProgressbar.Value += 1
        Next ' For Each ci As clsCol.CheckedItem In colUnsavedItems

    End Sub 'LoadUnsaved()

    ''' <summary>
    ''' Same as LoadUnsaved for ColChecked, except that rebuilt items are forced to Checked. Only
    ''' checked items are listed and marked violet, but the progress bar steps for every entry.
    ''' </summary>
    Private Sub LoadChecked()
        gStatus = "clsPictureFTPListview LoadChecked Start"
        Dim blnSortError As Boolean
        For Each ci As clsCol.CheckedItem In ColChecked
            blnSortError = False
            If blnESC Then Exit For
            If gBLNEsc Then Exit Sub
            Dim lvItem As ListViewItem = ci.lvItem
            If String.IsNullOrEmpty(lvItem.Name) OrElse String.IsNullOrEmpty(lvItem.Text) Then
                blnSortError = True
                lvItem = RestoreLVItemFromChecked(ci, True)
                lvItem.Checked = True
            End If
            If ci.largeImage IsNot Nothing AndAlso ci.smallImage IsNot Nothing Then
                LargeImageList.Images.Add(ci.largeImage)
                SmallImageList.Images.Add(ci.smallImage)
                lvItem.ImageIndex = LargeImageList.Images.Count - 1
            Else
                lvItem.ImageIndex = -1
            End If
            If lvItem.Checked Then
                If Not Me.VirtualMode Then
                    If Not blnSortError Then
                        If Not Items.Contains(lvItem) Then Items.Add(lvItem)
                    End If
                Else
                    If Not myCache.Contains(lvItem) Then myCache.Add(lvItem)
                End If

                lvItem.BackColor = Color.Violet
            End If

            If StatusProgressbar IsNot Nothing Then StatusProgressbar.Value += 1
        Next ' For Each ci As clsCol.CheckedItem In ColChecked

    End Sub 'LoadChecked()


#End Region

End Class 'Partial Public Class clsPictureFTPListview
