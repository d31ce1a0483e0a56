' Keeps the picture list view's items in step with files, folders and in-memory images, using
' either the normal Items collection or, in virtual mode, the _myCache list whose count drives
' VirtualListSize. Public entry points check InvokeRequired and run themselves again on the UI
' thread through Invoke, so worker threads get the same result as the UI thread. Both InsertLVItem
' overloads build an item, tag it through clsGrafics.SetLVItemProps, place it (by name order when
' sorting), then fill the detail columns with AddLVSubItems and draw the thumbnail only if the
' item is on screen. GetInsertPath supplies free names for new images; removal goes through
' RemoveByKey, DeleteLVItem or the undo-recording variant.
Imports LibBrabeTro

Partial Public Class ucPictureListview
    Inherits ListView

#Region "Variables"

#End Region

#Region "Subs"

    ''' <summary>
    ''' Redraws the thumbnails of selected items that are currently visible. It does nothing while
    ''' pictures load on scroll, while the list is empty, hidden or loading, or during shutdown.
    ''' </summary>
    Private Sub DrawSelItems()
        If _LoadPicsOnScroll Then Return
        If Items.Count < 1 Then Return
        If ClsGlobal.gShutdown Then Return
        If Not Visible OrElse isLoading Then Return
        ' Virtual mode has no real SelectedItems list, so the selection kept in ColSelected is
        ' walked instead.
        If Me.VirtualMode = False Then
            For Each LVItem As ListViewItem In Me.SelectedItems
                Try
                    If Me.ClientRectangle.IntersectsWith(LVItem.Bounds) Then
                        ' _Scroll is reset before each draw, in the same way as every other direct
                        ' DrawLVItem call in this file.
                        _Scroll = -1
                        DrawLVItem(LVItem, False, False)
                    End If
                Catch ex As Exception
                    ' Logging is wrapped in its own Try so that a failing logger cannot throw out
                    ' of the drawing loop.
                    Try
                        gLog.WriteException(ex)
                    Catch
                    End Try
                    ' The first failure ends the pass, so the remaining selected items are not
                    ' redrawn.
                    Exit Sub
                End Try
            Next
        Else
            For Each LVItem As ListViewItem In Me.ColSelected
                Try
                    If Me.ClientRectangle.IntersectsWith(LVItem.Bounds) Then
                        _Scroll = -1
                        DrawLVItem(LVItem, False, False)
                    End If
                Catch ex As Exception
                    Try
                        gLog.WriteException(ex)
                    Catch
                    End Try
                    Exit Sub
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reports whether a key exists in the non-virtual Items collection. During shutdown it returns
    ''' Nothing, which converts to False.
    ''' </summary>
    Public Function ListViewContainsKey(ByVal Key As String) As Boolean
        If gShutdown Then
            Return Nothing
        End If
        If InvokeRequired Then
            Dim d As New ListViewContainsKeyCallBack(AddressOf ListViewContainsKey)
            ' The result crosses threads as Object and is converted back to Boolean for the
            ' caller.
            Return CType(Invoke(d, New Object() {Key}), Boolean)
        Else
            ListViewContainsKey = Items.ContainsKey(Key)
        End If
    End Function

    ''' <summary>
    ''' Looks up an item by its key (the full path stored in Name). In virtual mode the cache lookup
    ''' is used, and any exception from it becomes Nothing.
    ''' </summary>
    Public Function GetItems(ByVal Path As String) As ListViewItem
        If InvokeRequired Then
            Dim d As New GetItemsCallBack(AddressOf GetItems)
            Return CType(Invoke(d, New Object() {Path}), ListViewItem)
        Else
            If VirtualMode = False Then
                ' The string indexer of ListViewItemCollection returns Nothing when no item has
                ' that key.
                Return Items.Item(Path)
            Else
                Try
                    Return myCache.Item(Path)
                Catch
                    Return Nothing
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds an in-memory image, such as a scan, as an unsaved item. If an item for the target path
    ''' already exists, a "copy of" name is chosen first. The item is recorded in _colUnsavedItems
    ''' and painted cyan.
    ''' </summary>
    Public Function InsertLVItem(ByRef Img As Image, Optional ByVal sort As Boolean = False, Optional ByVal UpdateVCache As Boolean = True, Optional ByVal blnLoadIfvisible As Boolean = False, Optional ByRef LargeImage As Image = Nothing, Optional ByRef SmallImage As Image = Nothing, Optional ByVal F As String = Nothing, Optional ByVal blnNoMultiTask As Boolean = False) As ListViewItem
        gStatus = "ucPictureListview.InsertLVItemImg Start"
        Dim Ext As String
        Dim blnInserted As Boolean
        Dim index As Integer
        Dim LVItem As ListViewItem = Nothing
        Dim FileName As String = ""
        ' The default name is resolved before marshaling, in the control's folder with a
        ' three-digit counter, for example New_ScannedImage000.jpg, then New_ScannedImage001.jpg
        ' if that is taken.
        If F Is Nothing Then F = GetInsertPath(path, "New_ScannedImage.jpg", False, True)
        If Me.InvokeRequired Then
            ' ByRef parameters cannot be captured by a VB lambda, so they are copied into locals
            ' before being passed to the UI thread.
            Dim tImg As Image = Img, tLarge As Image = LargeImage, tSmall As Image = SmallImage, tF As String = F
            Return CType(Invoke(New Func(Of ListViewItem)(Function() InsertLVItem(tImg, sort, UpdateVCache, blnLoadIfvisible, tLarge, tSmall, tF, blnNoMultiTask))), ListViewItem)
        Else
            ' Multi-threaded loading is switched off during the insert and restored at
            ' RestoreMultiThread.
            Dim tmp As Boolean = _blnMultiThread
            _blnMultiThread = False
            Ext = IO.Path.GetExtension(F).ToLower
            ' When the path is not yet listed (or marked), the given name is kept and the
            ' copy-name step is skipped.
            If Me.VirtualMode = False AndAlso Not Items.ContainsKey(F) Then
                If _colChecked.Count = 0 OrElse Not _colChecked.Contains(F) Then
                    GoTo InsertUnsaved
                End If
            End If
            If Me.VirtualMode = True AndAlso Not myCache.Contains(F) Then
                If _colSelected.Count = 0 OrElse Not _colSelected.Contains(F) Then
                    GoTo InsertUnsaved
                End If
            End If
            ' The path is already in use here, so it is replaced by a free "copy of" name from
            ' GetInsertPath.
            F = GetInsertPath(path, IO.Path.GetFileName(F), True, True)

InsertUnsaved:
            FileName = IO.Path.GetFileName(F)


            ' A second membership test on the final path decides whether anything is added. If the
            ' path is still present, control jumps straight to restoring the flag and Nothing is
            ' returned.
            If Me.VirtualMode = False AndAlso Not Items.ContainsKey(F) Then
                If _colChecked.Count = 0 OrElse Not _colChecked.Contains(F) Then

                    GoTo InsertLVItem
                End If
            End If
            If Me.VirtualMode = True Then
                If Not myCache.Contains(F) Then
                    If _colSelected.Count = 0 OrElse Not _colSelected.Contains(F) Then
                        GoTo InsertLVItem
                    End If
                End If
            End If

            GoTo RestoreMultiThread
InsertLVItem:
            SetStatusLabel(GetLang("Insert", "Füge ein", "general") & " " & F)
            LVItem = New ListViewItem(FileName)
            ' File size is read only if the path already exists on disk, otherwise 0. The supplied
            ' image and its size go into the item's tag.
            clsGrafics.SetLVItemProps(LVItem, Img, Img.Size, If(IO.File.Exists(F), FileLen(F), 0L), F, -1, False, False)
            LVItem.Name = F
            ' Tracks the item as unsaved. GetInsertPath consults this collection so no later name
            ' can collide with it.
            _colUnsavedItems.Add(New clsCol.CheckedItem(LVItem, Nothing, Nothing))
            If sort = False Then
                If Me.VirtualMode = True Then
                    _myCache.Add(LVItem)
                    If UpdateVCache = True Then
                        ' UpdateVCache = False lets a caller add many items and set
                        ' VirtualListSize once at the end.
                        Me.VirtualListSize = _myCache.Count
                    End If
                Else
                    Items.Add(LVItem)
                End If
            Else
                If Me.VirtualMode = True Then
                    ' Linear scan for the first item whose text compares greater than the new
                    ' name, using VB string comparison. For example, with a.jpg and c.jpg and a
                    ' new b.jpg, the loop stops at index 1. If nothing is greater, the item is
                    ' appended.
                    For index = 0 To _myCache.Count - 1
                        If _myCache.Item(index).Text > FileName Then
                            blnInserted = True
                            Exit For
                        End If
                    Next
                    If blnInserted = True Then
                        _myCache.Insert(index, LVItem)
                    Else
                        _myCache.Add(LVItem)
                    End If
                    If blnLoadIfvisible = False Then
                        ' In virtual mode only the affected row is repainted, and only when it
                        ' lies inside the client area.
                        If LVItem.Bounds.IntersectsWith(Me.ClientRectangle) Then
                            RedrawItems(LVItem.Index, LVItem.Index, False)
                        End If
                    End If
                    If UpdateVCache = True Then
                        Me.VirtualListSize = _myCache.Count
                    End If
                Else
                    For index = 0 To Me.Items.Count - 1
                        If Items.Item(index).Text > FileName Then
                            blnInserted = True
                            Exit For
                        End If
                    Next
                    If blnInserted Then
                        Items.Insert(index, LVItem)
                        If blnLoadIfvisible = False Then
                            If _LoadPicsOnScroll Then
                                RedrawItems(LVItem.Index, LVItem.Index, False)
                            Else
                                ' When pictures are not loaded on scroll, the scroll-finished
                                ' handler is reused to refresh the visible items after the order
                                ' changed.
                                OnScrollFinished(False)
                            End If
                        End If
                    Else
                        Items.Add(LVItem)
                        If blnLoadIfvisible = False Then
                            If _LoadPicsOnScroll Then
                                RedrawItems(LVItem.Index, LVItem.Index, False)
                            Else
                                OnScrollFinished(False)
                            End If
                        End If
                    End If
                End If
            End If
            ' Thumbnails are added only when both sizes are given. Large and small lists stay
            ' index-aligned, so one ImageIndex serves both views.
            If Not LargeImage Is Nothing AndAlso Not SmallImage Is Nothing Then
                LargeImageList.Images.Add(LargeImage)
                SmallImageList.Images.Add(SmallImage)
                LVItem.ImageIndex = LargeImageList.Images.Count - 1
            End If
            AddLVSubItems(LVItem)
            SetLVToolTipText(LVItem)
            ' An immediate draw happens only when the caller asks for it, no drawing is in
            ' progress (IsDrawing <= 0) and scroll loading is off.
            If blnLoadIfvisible = True AndAlso clsGrafics.IsDrawing <= 0 AndAlso _LoadPicsOnScroll = False Then
                If Me.ClientRectangle.IntersectsWith(LVItem.Bounds) Then
                    _Scroll = -1
                    DrawLVItem(LVItem, False, blnNoMultiTask)
                End If
            End If
            ' Cyan marks the item visually as an inserted, unsaved image.
            LVItem.BackColor = Drawing.Color.Cyan
RestoreMultiThread:
            _blnMultiThread = tmp
        End If
        Return LVItem
    End Function

    ''' <summary>
    ''' Builds the first file name in the folder that is free on disk, in the virtual cache, in
    ''' Items and among unsaved items, by increasing a counter i from 0.
    ''' </summary>
    Public Function GetInsertPath(ByVal Path As String, ByVal FileName As String, Optional ByVal AddCopy As Boolean = True, Optional ByVal AddNumber As Boolean = True) As String
        Dim i As Integer
        Dim strFullPath As String
        Dim CSS As String = ""
        ' An empty folder argument falls back to the control's current path.
        If String.IsNullOrEmpty(Path) Then Path = Me.path
        Do
            If AddCopy Then
                ' Copy names come from a localized pattern that receives the counter and the
                ' original name, for example "Kopie 0 von x.jpg", then "Kopie 1 von x.jpg".
                CSS = String.Format(GetLang("CopyOf", "Kopie {0} von {1}", "general"), i.ToString, FileName)
            Else
                If AddNumber Then
                    ' Numbered form: img.jpg gives img000.jpg, img001.jpg and so on.
                    CSS = IO.Path.GetFileNameWithoutExtension(FileName) & i.ToString("000") & IO.Path.GetExtension(FileName)
                Else
                    ' Plain form: the first try keeps img.jpg unchanged, then img0.jpg, img1.jpg,
                    ' because the suffix is i - 1 once i > 0.
                    CSS = IO.Path.GetFileNameWithoutExtension(FileName) & If(i = 0, "", CStr(i - 1)) & IO.Path.GetExtension(FileName)
                End If
            End If
            strFullPath = IO.Path.Combine(Path, CSS)
            i += 1
            If IO.File.Exists(strFullPath) = False Then
                ' A name that is free on disk may still be taken by a listed but unsaved item, so
                ' the loop keeps counting.
                If Me.VirtualMode AndAlso Me.myCache.Contains(strFullPath) Then Continue Do
                If Items.ContainsKey(strFullPath) Then Continue Do
                If _colUnsavedItems.Contains(strFullPath) = False Then
                    Exit Do
                End If
            End If
        Loop
        Return strFullPath
    End Function

    ''' <summary>
    ''' Removes the item with this key. In virtual mode it is removed from the cache and
    ''' VirtualListSize shrinks to match, so the list never asks for a row past the cache's end.
    ''' </summary>
    Public Sub RemoveByKey(ByVal Key As String)
        If InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf RemoveByKey)
            Invoke(d, New Object() {Key})
        Else
            If Not VirtualMode Then
                Items.RemoveByKey(Key)
            Else
                Me.myCache.Remove(Key)
                Me.VirtualListSize = Me.myCache.Count
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a file, a folder or a shortcut by path. Image files pass an extension and size filter,
    ''' folders get folder icons, and any other path is listed only when a large image is supplied.
    ''' Errors go to clsErrorHandling, and the item built so far (possibly Nothing) is returned.
    ''' </summary>
    Public Function InsertLVItem(ByVal F As String, Optional ByVal sort As Boolean = False, Optional ByVal UpdateVCache As Boolean = True, Optional ByVal blnLoadIfvisible As Boolean = False, Optional ByRef LargeImage As Image = Nothing, Optional ByRef SmallImage As Image = Nothing, Optional ByVal blnIsDirectory As Boolean = False, Optional ByVal blnIsFile As Boolean = False) As ListViewItem
        gStatus = "ucPictureListview.InsertLVItem Start"
        Dim Ext As String
        Dim blnInserted As Boolean
        Dim index As Integer
        Dim FileName As String
        ' Allowed extensions are joined with dots and the string ends in a dot. Testing for Ext &
        ' "." then matches whole extensions only: ".jpg." is found, but ".jp." is not.
        Dim extensions As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(_ShowRaw, _RawExtension, "") & "."
        Dim LVItem As ListViewItem = Nothing
        Dim strLnk As String = ""

        If Me.InvokeRequired Then
            Dim tLarge As Image = LargeImage, tSmall As Image = SmallImage
            Return CType(Invoke(New Func(Of ListViewItem)(Function() InsertLVItem(F, sort, UpdateVCache, blnLoadIfvisible, tLarge, tSmall, blnIsDirectory, blnIsFile))), ListViewItem)
        Else
            Try
                gStatus = "ucPictureListview.InsertLVItem CheckLink"
                ' For .lnk paths the shortcut target, if any, is read into strLnk. Later size, tag
                ' path and icon use the target, while the key stays the link path.
                If F.ToLower.IndexOf(".lnk") <> -1 Then
                    ShellLink.IsShellLink(F, strLnk)
                End If
                If Not strLnk = "" Then
                    If IO.File.Exists(strLnk) Then
                        GoTo InsertFile
                    End If
                Else
                    ' A caller that flags a path as a file skips the disk check. Without flags,
                    ' existence on disk decides.
                    If Not blnIsDirectory AndAlso blnIsFile Then
                        GoTo InsertFile
                    Else
                        If IO.File.Exists(F) Then
                            GoTo InsertFile
                        End If
                    End If
                End If
                GoTo InsertFolder

InsertFile:
                FileName = IO.Path.GetFileName(F)
                Ext = If(strLnk = "", IO.Path.GetExtension(F).ToLower, IO.Path.GetExtension(strLnk).ToLower)
                ' Names matched by RegExThumb are never listed.
                If RegExThumb.IsMatch(F) Then Exit Try
                ' Proceeds only for a known picture extension and a non-empty file. Note that the
                ' length is read from F even when a shortcut target was resolved.
                If Not (String.IsNullOrEmpty(Ext) OrElse Not extensions.IndexOf(Ext & ".") <> -1 OrElse My.Computer.FileSystem.GetFileInfo(F).Length <= 0) Then
                    If Me.VirtualMode = False AndAlso Not Items.ContainsKey(F) Then
                        If _colChecked.Count = 0 OrElse Not _colChecked.Contains(F) Then
                            GoTo InsertLVItem
                        End If
                    End If
                    If Me.VirtualMode = True Then
                        If Not myCache.Contains(F) Then
                            If _colSelected.Count = 0 OrElse Not _colSelected.Contains(F) Then
                                GoTo InsertLVItem
                            End If
                        End If
                    End If

                    ' A path already listed in Items is refreshed with UpdateLVItem instead of
                    ' being added twice.
                    If Not String.IsNullOrEmpty(F) AndAlso Items.ContainsKey(F) Then
                        UpdateLVItem(F, "", False, False)
                    End If
                    Exit Try
InsertLVItem:
                    SetStatusLabel(GetLang("Insert", "Füge ein", "general") & " " & F)
                    LVItem = New ListViewItem(FileName)
                    If strLnk = "" Then
                        clsGrafics.SetLVItemProps(LVItem, Nothing, New Size(0, 0), FileLen(F), F, -1, blnIsDirectory, blnIsFile)
                    Else
                        clsGrafics.SetLVItemProps(LVItem, Nothing, New Size(0, 0), FileLen(strLnk), strLnk, -1, blnIsDirectory, blnIsFile)
                    End If
                    LVItem.Name = F
                    If sort = False Then
                        If Me.VirtualMode = True Then
                            _myCache.Add(LVItem)
                            If UpdateVCache = True Then
                                Me.VirtualListSize = _myCache.Count
                            End If
                        Else
                            Items.Add(LVItem)
                        End If
                    Else
                        If Me.VirtualMode = True Then
                            For index = 0 To _myCache.Count - 1
                                If _myCache.Item(index).Text > FileName Then
                                    blnInserted = True
                                    Exit For
                                End If
                            Next
                            If blnInserted = True Then
                                _myCache.Insert(index, LVItem)
                            Else
                                _myCache.Add(LVItem)
                            End If
                            ' Virtual rows exist only through VirtualListSize, so the repaint
                            ' targets just this row if it is visible.
                            If LVItem.Bounds.IntersectsWith(Me.ClientRectangle) Then
                                RedrawItems(LVItem.Index, LVItem.Index, False)
                            End If
                            If UpdateVCache = True Then
                                Me.VirtualListSize = _myCache.Count
                            End If
                        Else
                            For index = 0 To Me.Items.Count - 1
                                If Items.Item(index).Text > FileName Then
                                    blnInserted = True
                                    Exit For
                                End If
                            Next
                            If blnInserted Then
                                Items.Insert(index, LVItem)
                                If _LoadPicsOnScroll Then
                                    RedrawItems(LVItem.Index, LVItem.Index, False)
                                Else
                                    OnScrollFinished(False)
                                End If
                            Else
                                Items.Add(LVItem)
                                If _LoadPicsOnScroll Then
                                    RedrawItems(LVItem.Index, LVItem.Index, False)
                                Else
                                    OnScrollFinished(False)
                                End If
                            End If
                        End If
                    End If
                    If Not LargeImage Is Nothing AndAlso Not SmallImage Is Nothing Then
                        LargeImageList.Images.Add(LargeImage)
                        SmallImageList.Images.Add(SmallImage)
                        LVItem.ImageIndex = LargeImageList.Images.Count - 1
                    End If
                    AddLVSubItems(LVItem)
                    SetLVToolTipText(LVItem)
                    ' Unlike the image overload, this check does not consult clsGrafics.IsDrawing.
                    If blnLoadIfvisible = True AndAlso _LoadPicsOnScroll = False Then
                        If Me.ClientRectangle.IntersectsWith(LVItem.Bounds) Then
                            _Scroll = -1
                            DrawLVItem(LVItem, False, False)
                        End If
                    End If
                End If
                Exit Try
InsertFolder:
                ' A path that is neither a file nor a folder (or a link whose target is no folder)
                ' falls through to InsertLargePic.
                If strLnk <> "" Then
                    If Not DirectoryExists(strLnk) Then GoTo InsertLargePic
                Else
                    If Not blnIsDirectory AndAlso Not DirectoryExists(F) Then GoTo InsertLargePic
                End If
                gStatus = "ucPictureListview.InsertLVItem InsertDirectory"
                ' Folder names matched by RegExBak are skipped.
                If RegExBak.IsMatch(IO.Path.GetFileName(F)) Then Exit Try
                LVItem = New ListViewItem(IO.Path.GetFileName(F))
                If strLnk <> "" Then
                    clsGrafics.SetLVItemProps(LVItem, Nothing, New Size(0, 0), 0, strLnk, -1, True, False)
                Else
                    clsGrafics.SetLVItemProps(LVItem, Nothing, New Size(0, 0), 0, F, -1, True, False)
                End If
                LVItem.Name = F
                ' A folder holding pictures gets ImageIndex -1 when folder previews are on, so it
                ' is drawn as a preview below; otherwise image 0 is used. Folder shortcuts use
                ' image 1.
                If strLnk = "" AndAlso clsGrafics.hasPictureFiles(F) Then
                    If _blnFolderPreview Then
                        LVItem.ImageIndex = -1
                    Else
                        LVItem.ImageIndex = 0
                    End If
                Else
                    If strLnk = "" Then
                        LVItem.ImageIndex = 0
                    Else
                        LVItem.ImageIndex = 1
                    End If
                End If
                AddLVSubItems(LVItem)
                SetLVToolTipText(LVItem)
                If VirtualMode Then
                    _myCache.Add(LVItem)
                Else
                    Items.Add(LVItem)
                End If
                If blnLoadIfvisible = True AndAlso _LoadPicsOnScroll = False Then
                    ' Only preview folders (index -1) are drawn right away; folders with a fixed
                    ' icon need no drawing.
                    If LVItem.ImageIndex = -1 Then
                        If Me.ClientRectangle.IntersectsWith(LVItem.Bounds) Then
                            _Scroll = -1
                            DrawLVItem(LVItem, False, False)
                        End If
                    End If
                End If
                Exit Try
InsertLargePic:
                ' Paths that are neither file nor folder are listed only when a large image is
                ' given to show for them.
                If Not LargeImage Is Nothing Then
                    LVItem = New ListViewItem(IO.Path.GetFileName(F))
                    If strLnk <> "" Then
                        clsGrafics.SetLVItemProps(LVItem, Nothing, New Size(0, 0), 0, strLnk, -1, blnIsDirectory, False)
                    Else
                        clsGrafics.SetLVItemProps(LVItem, Nothing, New Size(0, 0), 0, F, -1, blnIsDirectory, False)
                    End If
                    LVItem.Name = F
                    If Not LargeImage Is Nothing AndAlso Not SmallImage Is Nothing Then
                        LargeImageList.Images.Add(LargeImage)
                        SmallImageList.Images.Add(SmallImage)
                        LVItem.ImageIndex = LargeImageList.Images.Count - 1
                    End If
                    AddLVSubItems(LVItem)
                    SetLVToolTipText(LVItem)
                    If VirtualMode Then
                        _myCache.Add(LVItem)
                    Else
                        Items.Add(LVItem)
                    End If
                End If
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "")
            End Try
        End If
        Return LVItem
    End Function

    ''' <summary>
    ''' Fills the detail columns in a fixed order: size, last write, creation, last access, then
    ''' width X height. Exits if sub-items already exist, since a ListViewItem always holds one
    ''' sub-item for its text. Each sub-item's Tag keeps the raw value for sorting.
    ''' </summary>
    Public Overridable Sub AddLVSubItems(ByRef LVItem As ListViewItem)
        Dim strPath As String = LVItem.Name
        Dim fi As IO.FileInfo = Nothing
        Dim Di As IO.DirectoryInfo = Nothing
        Dim mp As LVItemProps = LVItem.Tag
        Dim size As Long
        If LVItem.SubItems.Count > 1 Then Exit Sub
        If Not String.IsNullOrEmpty(strPath) Then
            If mp.isFolder Then
                Di = New IO.DirectoryInfo(strPath)
                size = 0
            Else
                If IO.File.Exists(strPath) Then
                    fi = New IO.FileInfo(strPath)
                    ' A length already stored in the item's tag wins over the on-disk length.
                    size = If(mp.Length > 0, mp.Length, fi.Length)
                Else
                    size = mp.Length
                End If
            End If
            With LVItem.SubItems
                Dim LVsi As ListViewItem.ListViewSubItem
                Dim sizestring As String
                ' Sizes up to 1,048,576 bytes are shown in KB, larger ones in MB. For example 2048
                ' bytes gives 2.0000KB and 3,145,728 bytes gives 3.0000MB, with separators
                ' following the current culture.
                If size <= 1048576 Then
                    sizestring = (size / 1024).ToString("#,###.0000\K\B")
                Else
                    sizestring = (size / 1048576).ToString("#,###.0000\M\B")
                End If
                LVsi = .Add(sizestring)
                LVsi.Tag = size
                If Not fi Is Nothing Then
                    LVsi = LVItem.SubItems.Add(fi.LastWriteTime.ToString)
                    LVsi.Tag = fi.LastWriteTime
                    ' Only files widen the creation-date range. Comparing with Nothing tests for
                    ' the unset default date, so the first file sets both bounds.
                    If _minCreateDate = Nothing OrElse fi.CreationTime < _minCreateDate Then
                        _minCreateDate = fi.CreationTime
                    End If
                    If _maxCreateDate = Nothing OrElse fi.CreationTime > _maxCreateDate Then
                        _maxCreateDate = fi.CreationTime
                    End If
                    LVsi = LVItem.SubItems.Add(fi.CreationTime.ToString)
                    LVsi.Tag = fi.CreationTime
                    LVsi = LVItem.SubItems.Add(fi.LastAccessTime.ToString)
                    LVsi.Tag = fi.LastAccessTime
                Else
                    If Not Di Is Nothing Then
                        LVsi = LVItem.SubItems.Add(Di.LastWriteTime.ToString)
                        LVsi.Tag = Di.LastWriteTime
                        LVsi = LVItem.SubItems.Add(Di.CreationTime.ToString)
                        LVsi.Tag = Di.CreationTime
                        LVsi = LVItem.SubItems.Add(Di.LastAccessTime.ToString)
                        LVsi.Tag = Di.LastAccessTime
                    Else
                        ' Three empty date columns with Tag 0 keep the dimensions column in the
                        ' same position when the path exists neither as a file nor as a folder.
                        LVsi = LVItem.SubItems.Add("")
                        LVsi.Tag = 0
                        LVsi = LVItem.SubItems.Add("")
                        LVsi.Tag = 0
                        LVsi = LVItem.SubItems.Add("")
                        LVsi.Tag = 0
                    End If
                End If
                LVsi = LVItem.SubItems.Add(mp.Size.Width & "X" & mp.Size.Height)
                LVsi.Tag = mp.Size
            End With
        End If
    End Sub

    ''' <summary>
    ''' Looks the item up by key and passes it to the DeleteLVItem overload that takes the item, on
    ''' the UI thread.
    ''' </summary>
    Public Sub DeleteLVItem(ByVal Path As String)
        Dim LVItem As ListViewItem
        gStatus = "ucPictureListview.DeleteLVItem Start"
        If Me.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf DeleteLVItem)
            Invoke(d, New Object() {Path})
        Else
            LVItem = Items.Item(Path)
            DeleteLVItem(LVItem)
        End If
    End Sub

    Public Sub DeleteLVItemAndAddToUndo(ByVal LVItem As ListViewItem, Optional ByVal ParentUndo As clsUndo = Nothing)
        ' The undo entry is recorded before deletion while the item and the image in its tag are
        ' still available.
        Call AddToUndo(LVItem.Name, "", GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.aDeleted, LVItem, LVItem.Name, ParentUndo, False, DirectCast(LVItem.Tag, LVItemProps).Img, "")
        DeleteLVItem(LVItem)
    End Sub

#End Region

End Class
