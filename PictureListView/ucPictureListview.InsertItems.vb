' Adds, looks up, removes and redraws items of a picture ListView that works either in normal
' mode, where rows live in Items, or in virtual mode, where they live in the _myCache/myCache
' collection and VirtualListSize must be kept in step with its count. Public entry points called
' from another thread re-enter themselves through Invoke, so all list work runs on the UI thread.
' Both InsertLVItem overloads follow the same path: pick or check the key path, build the item
' with SetLVItemProps, place it either at the end or before the first alphabetically greater name,
' attach image-list entries, fill columns through AddLVSubItems and optionally draw it at once.
' GetInsertPath supplies free file names by checking the disk, the list and _colUnsavedItems.
Option Strict Off
Option Explicit On

Imports LibBrabeTro.clsCol
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.clsErrorHandling

Partial Public Class ucPictureListview
    Inherits System.Windows.Forms.ListView
    Implements LibBrabeTro.IFrmLang



    ''' <summary>
    ''' Redraws only those selected items whose bounds overlap the visible client area. It does
    ''' nothing while pictures load on scroll, when the list is empty, during shutdown, or while the
    ''' control is hidden or loading.
    ''' </summary>
    Private Sub DrawSelItems()
        If Me._LoadPicsOnScroll Then Return
        If Me.Items.Count < 1 Then Return
        If gShutdown Then Return
        If Me.Visible AndAlso Not isLoading Then
            If Not Me.VirtualMode Then
                For Each lvItem As ListViewItem In Me.SelectedItems
                    Try
                        If Me.ClientRectangle.IntersectsWith(lvItem.Bounds) Then
                            ' Every drawing path in this file sets _Scroll to -1 immediately
                            ' before calling DrawLVItem.
                            Me._Scroll = -1
                            Me.DrawLVItem(lvItem, False, False)
                        End If
                    Catch ex As Exception
                        Try
                            gLog.WriteException(ex)
                        Catch
                        End Try
                        ' One failing item ends the whole redraw, so the remaining selected items
                        ' are not drawn; the log write has its own Try so a logging failure cannot
                        ' escape.
                        Exit Sub
                    End Try
                Next
            Else

                ' In virtual mode the selection comes from ColSelected, not from SelectedItems.
                For Each lvItem As ListViewItem In Me.ColSelected
                    Try
                        If Me.ClientRectangle.IntersectsWith(lvItem.Bounds) Then
                            Me._Scroll = -1
                            Me.DrawLVItem(lvItem, False, False)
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
        End If
    End Sub

    ''' <summary>
    ''' Reports whether a key is present: in normal mode it matches Items keys (item Names), in
    ''' virtual mode it asks the cache. During shutdown it returns False without touching the
    ''' control.
    ''' </summary>
    Public Function ListViewContainsKey(ByVal Key As String) As Boolean
        If gShutdown Then Return False
        If Me.InvokeRequired Then
            Dim d As New ListViewContainsKeyCallBack(AddressOf ListViewContainsKey)
            ' Invoke returns Object; with Option Strict Off it is converted to Boolean implicitly.
            Return Me.Invoke(d, New Object() {Key})
        Else
            If Not Me.VirtualMode Then
                Return Me.Items.ContainsKey(Key)
            Else
                Return Me._myCache.Contains(Key)
            End If
        End If
    End Function

    ''' <summary>
    ''' Looks up an item by its key path. A null or empty path returns Nothing; in virtual mode a
    ''' missing key or any exception from the cache also yields Nothing.
    ''' </summary>
    Public Function GetItems(ByVal Path As String) As ListViewItem
        ' Both GetItems overloads write the same status text, so gStatus cannot tell them apart.
        gStatus = "ucPictureListview.GetItems Start"
        If Me.InvokeRequired Then
            Dim d As New GetItemsCallBack(AddressOf GetItems)
            Return CType(Me.Invoke(d, New Object() {Path}), ListViewItem)
        Else
            If Not String.IsNullOrEmpty(Path) Then
                If Not Me.VirtualMode Then
                    Return Me.Items(Path)
                Else
                    Try
                        If Me._myCache.Contains(Path) Then
                            Return Me.myCache(Path)
                        Else
                            Return Nothing
                        End If
                    Catch
                        Return Nothing
                    End Try
                End If
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Looks up an item by position; negative indexes return Nothing. In virtual mode the index is
    ''' checked against the cache count, e.g. with 5 cached items index 5 returns Nothing, and
    ''' exceptions are also mapped to Nothing.
    ''' </summary>
    Public Function GetItems(ByVal Index As Integer) As ListViewItem
        gStatus = "ucPictureListview.GetItems Start"
        If Me.InvokeRequired Then
            Dim d As New Func(Of Integer, ListViewItem)(AddressOf GetItems)
            Return CType(Me.Invoke(d, New Object() {Index}), ListViewItem)
        Else
            If Index > -1 Then
                If Not Me.VirtualMode Then
                    Return Me.Items.Item(Index)
                Else
                    Try
                        If Me._myCache.Count > Index Then
                            Return Me.myCache(Index)
                        Else
                            Return Nothing
                        End If
                    Catch
                        Return Nothing
                    End Try
                End If
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Inserts an in-memory image as a new, unsaved item and returns it, or returns Nothing when
    ''' even the derived name is already in use. Every item it creates is recorded in
    ''' _colUnsavedItems and given a cyan background.
    ''' </summary>
    Public Function InsertLVItem(ByRef Img As Image, Optional ByVal sort As Boolean = False, Optional ByVal UpdateVCache As Boolean = True, Optional ByVal blnLoadIfvisible As Boolean = False, Optional ByRef LargeImage As Image = Nothing, Optional ByRef SmallImage As Image = Nothing, Optional ByVal F As String = Nothing, Optional ByVal blnNoMultiTask As Boolean = False) As ListViewItem
        gStatus = "ucPictureListview.InsertLVItemImg Start"
        Dim lastExt As String, lvItem As ListViewItem = Nothing

        Dim newFileName As String = ""
        Dim sort_i As Integer
        ' Without a given path a numbered name is generated: GetInsertPath with AddCopy False
        ' tries "New_ScannedImage000.jpg", then "...001.jpg", and so on until one is free.
        If F Is Nothing Then F = GetInsertPath(Me.path, "New_ScannedImage.jpg", False)

        If Me.InvokeRequired Then
            ' F was already chosen on the calling thread and crosses with the other arguments.
            Dim tImg As Image = Img, tLarge As Image = LargeImage, tSmall As Image = SmallImage
            ' VB does not allow ByRef parameters inside a lambda, so the images are copied to
            ' locals before the call is marshalled to the UI thread.
            Return CType(Me.Invoke(New Func(Of ListViewItem)(Function() InsertLVItem(tImg, sort, UpdateVCache, blnLoadIfvisible, tLarge, tSmall, F, blnNoMultiTask))), ListViewItem)
        Else
            ' Multi-threaded drawing is switched off for the duration of the insert and restored
            ' just before returning.
            Dim blnOldMulti As Boolean = _blnMultiThread
            _blnMultiThread = False
            lastExt = IO.Path.GetExtension(F).ToLower
            ' AndAlso binds tighter than OrElse, so the test reads: (normal mode and F not in
            ' Items nor _colChecked) or (virtual mode and F not in the cache nor _colSelected).
            ' When F is already taken, a "copy of" name is derived instead.
            If Not (Not Me.VirtualMode AndAlso Not Me.Items.ContainsKey(F) AndAlso (_colChecked.Count = 0 OrElse Not _colChecked.Contains(F)) OrElse Me.VirtualMode AndAlso Not Me.myCache.Contains(F) AndAlso (_colSelected.Count = 0 OrElse Not _colSelected.Contains(F))) Then
                F = GetInsertPath(Me.path, IO.Path.GetFileName(F))
            End If
            newFileName = IO.Path.GetFileName(F)
            ' The same test runs again on the possibly derived name; if that still clashes,
            ' nothing is inserted and Nothing is returned.
            If Not Me.VirtualMode AndAlso Not Me.Items.ContainsKey(F) AndAlso (_colChecked.Count = 0 OrElse Not _colChecked.Contains(F)) OrElse Me.VirtualMode AndAlso Not Me.myCache.Contains(F) AndAlso (_colSelected.Count = 0 OrElse Not _colSelected.Contains(F)) Then
                SetStatusLabel(GetLang("Insert", "Füge ein", "general") & " " & F)
                lvItem = New ListViewItem(newFileName)
                ' The real image and its size go into the item properties; the file length is read
                ' only when F already exists on disk, otherwise 0.
                Call SetLVItemProps(lvItem, Img, Img.Size, If(IO.File.Exists(F), FileLen(F), 0L), F, -1, False, False)
                lvItem.Name = F
                ' Registering the item as unsaved makes GetInsertPath skip this name for later
                ' inserts.
                Me._colUnsavedItems.Add(New CheckedItem(lvItem, Nothing, Nothing))
                If Not sort Then
                    If Me.VirtualMode Then
                        Me._myCache.Add(lvItem)
                        ' Passing UpdateVCache False lets a caller add many items and set
                        ' VirtualListSize once at the end.
                        If UpdateVCache Then Me.VirtualListSize = Me._myCache.Count
                    Else
                        Me.Items.Add(lvItem)
                    End If
                Else
                    If Me.VirtualMode Then
                        ' Sorted insert does a linear scan for the first item whose text compares
                        ' greater than the new name. Example: "a.jpg","c.jpg" plus "b.jpg" stops
                        ' at 1 and inserts there; if no name is greater, the finished loop leaves
                        ' sort_i equal to Count and the item is appended, which also covers an
                        ' empty list (sort_i 0 > -1).
                        For sort_i = 0 To Me._myCache.Count - 1
                            If Me._myCache.Item(sort_i).Text > newFileName Then
                                Exit For
                            End If
                        Next
                        If Not sort_i > Me._myCache.Count - 1 Then
                            Me._myCache.Insert(sort_i, lvItem)
                        Else
                            Me._myCache.Add(lvItem)
                        End If
                        If Not blnLoadIfvisible Then
                            ' The visible row is redrawn here only when blnLoadIfvisible is False,
                            ' because that option draws the item further down instead.
                            If lvItem.Bounds.IntersectsWith(Me.ClientRectangle) Then
                                Me.RedrawItems(lvItem.Index, lvItem.Index, False)
                            End If
                        End If
                        If UpdateVCache Then
                            Me.VirtualListSize = Me._myCache.Count
                        End If
                    Else
                        For sort_i = 0 To Me.Items.Count - 1
                            If Me.Items.Item(sort_i).Text > newFileName Then
                                Exit For
                            End If
                        Next
                        If Not sort_i > Me.Items.Count - 1 Then
                            Me.Items.Insert(sort_i, lvItem)

                            ' With load-on-scroll only the new row is redrawn; otherwise
                            ' OnScrollFinished(False) is called.
                            If Not blnLoadIfvisible Then
                                If _LoadPicsOnScroll Then
                                    Me.RedrawItems(lvItem.Index, lvItem.Index, False)
                                Else
                                    Me.OnScrollFinished(False)
                                End If
                            End If
                        Else
                            Me.Items.Add(lvItem)
                            If Not blnLoadIfvisible Then
                                If _LoadPicsOnScroll Then
                                    Me.RedrawItems(lvItem.Index, lvItem.Index, False)
                                Else
                                    Me.OnScrollFinished(False)
                                End If
                            End If
                        End If
                    End If
                End If

                ' Both images are needed; they are appended to the large and small lists together
                ' so one index addresses the pair, and the item points at the last large-list
                ' entry.
                If Not LargeImage Is Nothing AndAlso Not SmallImage Is Nothing Then
                    Me.LargeImageList.Images.Add(LargeImage)
                    Me.SmallImageList.Images.Add(SmallImage)
                    lvItem.ImageIndex = Me.LargeImageList.Images.Count - 1
                End If


                ' Passing Nothing makes AddLVSubItems read the file info itself when the path
                ' exists on disk.
                Call Me.AddLVSubItems(lvItem, Nothing)
                Call Me.SetLVToolTipText(lvItem)
                ' Immediate drawing also requires that no graphics drawing is in progress
                ' (IsDrawing <= 0) and that the item is visible; blnNoMultiTask is passed on to
                ' DrawLVItem.
                If blnLoadIfvisible AndAlso clsGrafics.IsDrawing <= 0 AndAlso Not _LoadPicsOnScroll Then
                    If Me.ClientRectangle.IntersectsWith(lvItem.Bounds) Then
                        Me._Scroll = -1
                        Me.DrawLVItem(lvItem, False, blnNoMultiTask)
                    End If
                End If
                lvItem.BackColor = Color.Cyan

            End If
            ' Restores the multi-thread flag saved on entry.
            _blnMultiThread = blnOldMulti
            Return lvItem
        End If

    End Function

    ''' <summary>
    ''' Returns the first candidate path that does not exist on disk, is not in the cache (virtual
    ''' mode), not an Items key and not in _colUnsavedItems. AddCopy uses the localized "CopyOf"
    ''' pattern with {0} the counter and {1} the file name. AddNumber appends a three-digit counter:
    ''' "x000.jpg", "x001.jpg". Without AddNumber the first try is the name unchanged, then counter
    ''' minus one: "x.jpg", "x0.jpg", "x1.jpg".
    ''' </summary>
    Public Function GetInsertPath(ByVal Path As String, ByVal FileName As String, Optional ByVal AddCopy As Boolean = True, Optional ByVal AddNumber As Boolean = True) As String
        Dim F As String
        Dim cnt2 As Integer
        ' A null or empty folder falls back to the control's own path.
        If String.IsNullOrEmpty(Path) Then Path = Me.path
        Do
            If AddCopy Then
                F = IO.Path.Combine(Path, String.Format(GetLang("CopyOf", "Kopie {0} von {1}", "general"), cnt2, FileName))
            Else
                F = IO.Path.Combine(Path, IO.Path.GetFileNameWithoutExtension(FileName) & If(AddNumber, cnt2.ToString("000"), If(cnt2 = 0, "", CStr(cnt2 - 1))) & IO.Path.GetExtension(FileName))
            End If
            ' The counter is incremented before the checks so that Continue Do moves on to the
            ' next candidate; the loop has no upper bound.
            cnt2 += 1
            If Not IO.File.Exists(F) Then
                If Me.VirtualMode AndAlso Me.myCache.Contains(F) Then Continue Do
                ' Items keys are checked in both modes, including virtual mode.
                If Me.Items.ContainsKey(F) Then Continue Do
                If Not Me._colUnsavedItems.Contains(F) Then Exit Do
            End If
        Loop
        Return F

    End Function

    ''' <summary>
    ''' Removes an item by key; the String-parameter SetTextCallback delegate is reused for
    ''' marshalling. In virtual mode the cache entry is removed and VirtualListSize shrinks to
    ''' match.
    ''' </summary>
    Public Sub RemoveByKey(ByVal Key As String)
        If Me.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf RemoveByKey)
            Me.Invoke(d, New Object() {Key})
        Else
            If Not Me.VirtualMode Then
                Me.Items.RemoveByKey(Key)
            Else
                Me.myCache.Remove(Key)
                Me.VirtualListSize = Me.myCache.Count
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts a file, a folder or the target of a shell link. Three branches: existing file with a
    ''' supported extension, existing directory, or, when neither exists, an entry built only from a
    ''' supplied LargeImage. Exceptions go to HandleError and whatever lvItem holds by then is
    ''' returned.
    ''' </summary>
    Public Function InsertLVItem(ByVal F As String, Optional ByVal sort As Boolean = False, Optional ByVal UpdateVCache As Boolean = True, Optional ByVal blnLoadIfvisible As Boolean = False, Optional ByRef LargeImage As Image = Nothing, Optional ByRef SmallImage As Image = Nothing, Optional ByVal blnIsDirectory As Boolean = False, Optional ByVal blnIsFile As Boolean = False) As ListViewItem
        gStatus = "ucPictureListview.InsertLVItem Start"
        Dim lastExt As String, lvItem As ListViewItem = Nothing
        Dim newFileName As String = ""
        Dim sort_i As Integer

        ' The list is wrapped in dots and searched for extension plus ".", so only whole
        ' extensions match: ".png" finds ".png." while ".jp" looks for ".jp." and fails. The raw
        ' extension is added only when _ShowRaw is set.
        Dim ValidFormats As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(_ShowRaw, _RawExtension, "") & "."
        If Me.InvokeRequired Then
            Dim tLarge As Image = LargeImage, tSmall As Image = SmallImage
            Return CType(Me.Invoke(New Func(Of ListViewItem)(Function() InsertLVItem(F, sort, UpdateVCache, blnLoadIfvisible, tLarge, tSmall, blnIsDirectory, blnIsFile))), ListViewItem)
        Else
            Try
                gStatus = "ucPictureListview.InsertLVItem CheckLink"
                Dim newF As String = ""
                ' Any path containing ".lnk", in any case, is given to ShellLink.IsShellLink with
                ' newF; a non-empty newF afterwards is treated as the link target.
                If F.ToLower.IndexOf(".lnk") <> -1 Then
                    ShellLink.IsShellLink(F, newF)
                End If
                ' The file branch runs when the link target is an existing file, or when there is
                ' no target and either the caller flags a file (blnIsFile without blnIsDirectory)
                ' or F exists on disk.
                If newF <> "" AndAlso IO.File.Exists(newF) OrElse newF = "" AndAlso (Not blnIsDirectory AndAlso blnIsFile OrElse IO.File.Exists(F)) Then

                    newFileName = IO.Path.GetFileName(F)
                    lastExt = If(newF = "", IO.Path.GetExtension(F).ToLower, IO.Path.GetExtension(newF).ToLower)
                    ' Names matching RegExThumb are skipped and Nothing is returned; the extension
                    ' check uses the link target's extension when there is one.
                    If RegExThumb.IsMatch(F) Then
                        Exit Function
                    End If
                    If String.IsNullOrEmpty(lastExt) OrElse ValidFormats.IndexOf(lastExt & ".") = -1 Then
                        Exit Function
                    End If
                    ' Read File Properties
                    Dim fsi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(F)
                    ' Zero-length files are ignored. For a link, fsi describes the .lnk file
                    ' itself, while the stored length and path come from the target.
                    If fsi.Length > 0 Then
                        If Not Me.VirtualMode AndAlso Not Me.Items.ContainsKey(F) AndAlso (_colChecked.Count = 0 OrElse Not _colChecked.Contains(F)) OrElse Me.VirtualMode AndAlso Not Me.myCache.Contains(F) AndAlso (_colSelected.Count = 0 OrElse Not _colSelected.Contains(F)) Then
                            SetStatusLabel(GetLang("Insert", "Füge ein", "general") & " " & F)
                            lvItem = New ListViewItem(newFileName)
                            If newF = "" Then
                                Call SetLVItemProps(lvItem, Nothing, New Size(0, 0), fsi.Length, F, -1, blnIsDirectory, blnIsFile)
                            Else
                                Call SetLVItemProps(lvItem, Nothing, New Size(0, 0), FileLen(newF), newF, -1, blnIsDirectory, blnIsFile)
                            End If
                            ' The key stays the path that was passed in, even when the properties
                            ' describe a link target, so lookups use the link path.
                            lvItem.Name = F
                            If Not sort Then
                                If Me.VirtualMode Then
                                    Me._myCache.Add(lvItem)
                                    If UpdateVCache Then Me.VirtualListSize = Me._myCache.Count
                                Else
                                    Me.Items.Add(lvItem)
                                End If
                            Else
                                If Me.VirtualMode Then
                                    For sort_i = 0 To Me._myCache.Count - 1
                                        If Me._myCache.Item(sort_i).Text > newFileName Then
                                            Exit For
                                        End If
                                    Next
                                    If Not sort_i > Me._myCache.Count - 1 Then
                                        Me._myCache.Insert(sort_i, lvItem)
                                    Else
                                        Me._myCache.Add(lvItem)
                                    End If
                                    ' Unlike the image overload, this sorted virtual insert
                                    ' redraws a visible row regardless of blnLoadIfvisible.
                                    If lvItem.Bounds.IntersectsWith(Me.ClientRectangle) Then
                                        Me.RedrawItems(lvItem.Index, lvItem.Index, False)
                                    End If
                                    If UpdateVCache Then
                                        Me.VirtualListSize = Me._myCache.Count
                                    End If
                                Else
                                    For sort_i = 0 To Me.Items.Count - 1
                                        If Me.Items.Item(sort_i).Text > newFileName Then
                                            Exit For
                                        End If
                                    Next
                                    If Not sort_i > Me.Items.Count - 1 Then
                                        Me.Items.Insert(sort_i, lvItem)
                                        If _LoadPicsOnScroll Then
                                            Me.RedrawItems(lvItem.Index, lvItem.Index, False)
                                        Else
                                            Me.OnScrollFinished(False)
                                        End If
                                    Else
                                        Me.Items.Add(lvItem)
                                        If _LoadPicsOnScroll Then
                                            Me.RedrawItems(lvItem.Index, lvItem.Index, False)
                                        Else
                                            Me.OnScrollFinished(False)
                                        End If
                                    End If
                                End If
                            End If

                            If Not LargeImage Is Nothing AndAlso Not SmallImage Is Nothing Then
                                Me.LargeImageList.Images.Add(LargeImage)
                                Me.SmallImageList.Images.Add(SmallImage)
                                lvItem.ImageIndex = Me.LargeImageList.Images.Count - 1
                            End If


                            Call Me.AddLVSubItems(lvItem, fsi)

                            Call Me.SetLVToolTipText(lvItem)
                            If blnLoadIfvisible AndAlso Not _LoadPicsOnScroll Then
                                If Me.ClientRectangle.IntersectsWith(lvItem.Bounds) Then
                                    Me._Scroll = -1
                                    Me.DrawLVItem(lvItem, False, False)
                                End If
                            End If
                        ElseIf Not String.IsNullOrEmpty(F) AndAlso Me.Items.ContainsKey(F) Then
                            ' An existing row is refreshed instead of duplicated, but only in
                            ' normal mode; in virtual mode an existing key leads to no action.
                            UpdateLVItem(F, "", False, False)
                        End If
                    End If
                ElseIf Not String.IsNullOrEmpty(newF) AndAlso DirectoryExists(newF) OrElse newF = "" AndAlso (blnIsDirectory OrElse DirectoryExists(F)) Then
                    ' Folder names matching RegExBak are skipped and Nothing is returned.
                    gStatus = "ucPictureListview.InsertLVItem InsertDirectory"
                    If RegExBak.IsMatch(IO.Path.GetFileName(F)) Then
                        Exit Function
                    End If

                    lvItem = New ListViewItem(IO.Path.GetFileName(F))
                    If newF <> "" Then
                        Call SetLVItemProps(lvItem, Nothing, New Size(0, 0), 0L, newF, -1, True, False)
                    Else
                        Call SetLVItemProps(lvItem, Nothing, New Size(0, 0), 0L, F, -1, True, False)
                    End If
                    lvItem.Name = F
                    ' Icon choice: a real folder containing pictures gets -1 when folder preview
                    ' is on, so it is drawn below, otherwise 0; any other real folder gets 0; a
                    ' link to a folder gets 1.
                    If newF = "" AndAlso hasPictureFiles(F) Then
                        If _blnFolderPreview Then
                            lvItem.ImageIndex = -1
                        Else
                            lvItem.ImageIndex = 0
                        End If
                    ElseIf newF = "" Then
                        lvItem.ImageIndex = (0)
                    Else
                        lvItem.ImageIndex = (1)
                    End If


                    ' Folders get their columns before being added and are appended without
                    ' sorting; in virtual mode VirtualListSize is updated even when UpdateVCache
                    ' is False.
                    Call Me.AddLVSubItems(lvItem, Nothing)
                    Call Me.SetLVToolTipText(lvItem)
                    If Me.VirtualMode Then
                        Me._myCache.Add(lvItem)
                        Me.VirtualListSize = Me._myCache.Count
                    Else
                        Me.Items.Add(lvItem)
                    End If
                    If blnLoadIfvisible AndAlso Not _LoadPicsOnScroll AndAlso lvItem.ImageIndex = -1 Then
                        If Me.ClientRectangle.IntersectsWith(lvItem.Bounds) Then
                            Me._Scroll = -1
                            Me.DrawLVItem(lvItem, False, False)
                        End If
                    End If
                Else
                    ' A path that is neither an existing file nor a directory becomes an item only
                    ' when LargeImage is given; ImageIndex is set only if SmallImage is given too.
                    If LargeImage IsNot Nothing Then
                        lvItem = New ListViewItem(IO.Path.GetFileName(F))
                        If newF <> "" Then

                            Call SetLVItemProps(lvItem, Nothing, New Size(0, 0), 0L, newF, -1, blnIsDirectory, False)
                        Else

                            Call SetLVItemProps(lvItem, Nothing, New Size(0, 0), 0L, F, -1, blnIsDirectory, False)
                        End If

                        lvItem.Name = F
                        If Not LargeImage Is Nothing AndAlso Not SmallImage Is Nothing Then
                            Me.LargeImageList.Images.Add(LargeImage)
                            Me.SmallImageList.Images.Add(SmallImage)
                            lvItem.ImageIndex = Me.LargeImageList.Images.Count - 1
                        End If

                        Call Me.AddLVSubItems(lvItem, Nothing)
                        Call Me.SetLVToolTipText(lvItem)
                        If Me.VirtualMode Then
                            Me._myCache.Add(lvItem)
                            Me.VirtualListSize = Me._myCache.Count
                        Else
                            Me.Items.Add(lvItem)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The item, possibly half-built and possibly already in the list, is still
                ' returned after the error is handled.
                HandleError(ex, "")
            End Try
            Return lvItem
        End If
    End Function

    ''' <summary>
    ''' Adds five columns after the name: size, last write, creation, last access and pixel
    ''' dimensions, each with a raw value in Tag for sorting. It runs once per item, because the
    ''' item text already counts as the first sub-item. Tag must already hold LVItemProps from
    ''' SetLVItemProps; an empty Name adds nothing.
    ''' </summary>
    Public Overridable Sub AddLVSubItems(ByRef LVItem As ListViewItem, ByVal fsi As IO.FileInfo)
        Dim di As IO.DirectoryInfo
        Dim FileName As String = LVItem.Name
        di = Nothing
        Dim Length As Long
        Dim Props As LVItemProps = CType(LVItem.Tag, LVItemProps)
        If LVItem.SubItems.Count > 1 Then Exit Sub
        If Not String.IsNullOrEmpty(FileName) Then
            ' Length source: 0 for folders; for files the stored length when positive, else the
            ' FileInfo length; with no disk info only the stored length.
            If Props.isFolder Then
                di = New IO.DirectoryInfo(FileName)
                Length = 0
            ElseIf fsi Is Nothing AndAlso IO.File.Exists(FileName) Then
                fsi = New IO.FileInfo(FileName)
                Length = If(Props.Length > 0, Props.Length, fsi.Length)
            ElseIf fsi IsNot Nothing Then
                Length = If(Props.Length > 0, Props.Length, fsi.Length)
            Else
                Length = Props.Length
            End If
            Dim SubItem As ListViewItem.ListViewSubItem
            ' Sizes above 1,048,576 bytes are shown in MB, others in KB with one decimal:
            ' 3,145,728 gives "3.0MB", 1536 gives "1.5KB", and since "#" drops a leading zero 0
            ' gives ".0KB". Separators follow the current culture.
            SubItem = LVItem.SubItems.Add(If(Length > 1024 ^ 2, (Length / 1024 ^ 2).ToString("#,###.0\M\B"), (Length / 1024).ToString("#,###.0\K\B")))
            SubItem.Tag = Length
            If fsi IsNot Nothing Then
                SubItem = LVItem.SubItems.Add(fsi.LastWriteTime.ToString)
                SubItem.Tag = fsi.LastWriteTime
                ' Tracks the earliest and latest creation time over the items added through this
                ' method, with DateTime.MinValue meaning not yet set; folders and items without
                ' file info do not count.
                If _minCreateDate = DateTime.MinValue OrElse fsi.CreationTime < _minCreateDate Then
                    _minCreateDate = fsi.CreationTime
                End If
                If _maxCreateDate = DateTime.MinValue OrElse fsi.CreationTime > _maxCreateDate Then
                    _maxCreateDate = fsi.CreationTime
                End If
                SubItem = LVItem.SubItems.Add(fsi.CreationTime.ToString)
                SubItem.Tag = fsi.CreationTime
                SubItem = LVItem.SubItems.Add(fsi.LastAccessTime.ToString)
                SubItem.Tag = fsi.LastAccessTime
            ElseIf di IsNot Nothing Then
                SubItem = LVItem.SubItems.Add(di.LastWriteTime.ToString)
                SubItem.Tag = di.LastWriteTime
                SubItem = LVItem.SubItems.Add(di.CreationTime.ToString)
                SubItem.Tag = di.CreationTime
                SubItem = LVItem.SubItems.Add(di.LastAccessTime.ToString)
                SubItem.Tag = di.LastAccessTime
            Else
                ' Without disk info three empty placeholders tagged 0 keep the column positions
                ' the same as for real files.
                SubItem = LVItem.SubItems.Add("")
                SubItem.Tag = 0
                SubItem = LVItem.SubItems.Add("")
                SubItem.Tag = 0
                SubItem = LVItem.SubItems.Add("")
                SubItem.Tag = 0
            End If
            ' Dimensions come from the stored size, so inserts that pass Size(0, 0) show "0X0".
            SubItem = LVItem.SubItems.Add(CStr(Props.Size.Width) & "X" & CStr(Props.Size.Height))
            SubItem.Tag = Props.Size
        End If
    End Sub

End Class
