' Shows FTP and WebDav entries as FTPLVItem items in the picture list view, adding remote
' thumbnail loading, update and insertion on top of ucPictureListview. UpdateLVItem is the entry
' point when a remote entry changes: it moves itself onto the UI thread, then either refreshes the
' item found under the old key, creates it through InsertLVItem, or removes it. InsertLVItem
' builds the item and places it at the end or in name order, in Items or in the virtual cache.
' DrawLVItem loads thumbnails for FTP items that have no image yet and passes every other item to
' the base class. Items are keyed by the full name string in Items, myCache and the unsaved,
' checked and selected collections, and each clsGrafics INCIsDrawing call is paired with a
' DECIsDrawing call.
Imports System.Threading
Imports LibBrabeTro
Imports System.IO
Imports PictureListView
Imports clsFolderTreeview
Partial Public Class clsPictureFTPListview
    Inherits ucPictureListview

    ''' <summary>
    ''' Zeichnet ein LVItem, wenn das Bild fehlt
    ''' </summary>
    ''' <param name="Item"></param>
    ''' <remarks></remarks>
    Public Overrides Sub DrawLVItem(ByRef Item As ListViewItem, Optional ByVal Refresh As Boolean = False, Optional ByVal blnNoMultiTask As Boolean = False)

        ' The Tag holds the LVItemProps; only FTP items whose props carry no Img take the remote
        ' path below.
        Dim objProps As LVItemProps = Item.Tag
        If TypeOf Item Is FTPLVItem AndAlso Not objProps Is Nothing AndAlso objProps.Img Is Nothing Then
            ' Thumbnails load only for items that have no image yet (-1) or when a refresh is
            ' forced; otherwise control falls through to the base drawing further down.
            If Item.ImageIndex = -1 OrElse Refresh Then
                gStatus = "clsPictureFTPListview.DrawLVItem LoadImages DataLVItem: " & Item.Name
                Dim objFtpProps = DirectCast(Item, FTPLVItem).FTPProps

                Try
                    Me.Cursor = Cursors.WaitCursor
                    ' The drawing counter is raised here and lowered in Finally, so it stays
                    ' balanced even when loading throws; InsertLVItem reads IsDrawing before it
                    ' draws immediately.
                    clsGrafics.INCIsDrawing()

                    Dim LargeImage As Image = Nothing
                    Dim SmallImage As Image = Nothing

                    If Not objFtpProps.FullUri Is Nothing AndAlso Not String.IsNullOrEmpty(objFtpProps.FullUri.ToString) Then

                        If LargeImage Is Nothing Then
                            ' AndAlso binds tighter than OrElse, so the file branch runs when
                            ' extFileInfo says File, or whenever File is non-empty even if
                            ' extFileInfo is Nothing.
                            If Not objFtpProps.extFileInfo Is Nothing AndAlso objFtpProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.File OrElse Not String.IsNullOrEmpty(objFtpProps.File) Then
                                gStatus = "clsPictureFTPListview.DrawLVItem GetthumbsofftpProps"

                                ' While FTP drawing is suppressed and no refresh is asked for,
                                ' files get the image list entries at index 2 and folders those at
                                ' index 0 instead of real thumbnails.
                                If Not Refresh AndAlso _blnDontDrawItemFTPWebDav Then
                                    LargeImage = Me.LargeImageList.Images.Item(2)
                                    SmallImage = Me.SmallImageList.Images.Item(2)
                                Else
                                    clsFTPWebDav.GetThumbsOfFTPProps(objFtpProps, LargeImage, SmallImage)
                                End If
                            Else
                                gStatus = "clsPictureFTPListview.DrawLVItem GetPictureFolderImage"
                                If Not Refresh AndAlso _blnDontDrawItemFTPWebDav Then
                                    LargeImage = Me.LargeImageList.Images.Item(0)
                                    SmallImage = Me.SmallImageList.Images.Item(0)
                                Else
                                    ' The last argument uses integer division, so a ThumbSize of
                                    ' 160 passes 8.
                                    LargeImage = clsFTPWebDav.GetPictureFolderImage(clsGrafics.ThumbSize, objFtpProps, clsGrafics.bgImage, 4, clsGrafics.ThumbSize \ 20)
                                    ' The small image is a 32-pixel thumb made from the large
                                    ' folder image.
                                    SmallImage = clsGrafics.GetThumb(32, LargeImage)
                                End If
                            End If
                        End If

                        If Not LargeImage Is Nothing Then
                            Try
                                ' Both lists are appended together, so Count - 1 of the large list
                                ' is also the index of the new small image; adding to only one
                                ' would misalign them.
                                Me.LargeImageList.Images.Add(LargeImage)
                                Me.SmallImageList.Images.Add(SmallImage)
                                Item.ImageIndex = Me.LargeImageList.Images.Count - 1
                                UpdateUnsavedChecked(Item)
                            Catch ex As Exception
                                Try
                                    gLog.WriteException(ex, TraceEventType.Error, "clsPictureFTPListview.DrawLVItem")
                                Catch
                                End Try
                            End Try
                        Else
                            ' With no image available the item gets index 0, the same entry used
                            ' as the folder placeholder.
                            Item.ImageIndex = 0
                        End If
                    End If


                Catch ex As Exception
                    gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "clsPictureFTPListview.DrawLVItem"))
                Finally


                    Me.Cursor = Cursors.Default
                    clsGrafics.DECIsDrawing()
                End Try
                ' Returning here keeps the base class from drawing the FTP item a second time.
                Exit Sub
            End If
        End If


        gStatus = "clsPictureFTPListview.DrawLVItem LoadImages LVItem: " & Item.Name
        Try
            ' The counter is touched only when drawing runs synchronously, with multithreading off
            ' or explicitly forbidden; the same condition guards the decrement so the two calls
            ' always pair.
            If Not _blnMultiThread OrElse blnNoMultiTask Then clsGrafics.INCIsDrawing()
            MyBase.DrawLVItem(Item, Refresh, blnNoMultiTask)
        Finally
            If Not _blnMultiThread OrElse blnNoMultiTask Then clsGrafics.DECIsDrawing()
        End Try
    End Sub

    ''' <summary>
    ''' Sorting is only forwarded to the base class.
    ''' </summary>
    Public Overrides Sub Sort(ByVal Column As Integer, Optional ByVal blnRepeat As Boolean = False)
        MyBase.Sort(Column, blnRepeat)
    End Sub

    ''' <summary>
    ''' Lets code in this class raise EnableMenus, since an event can only be raised from inside its
    ''' own class.
    ''' </summary>
    Protected Sub RaiseEnableMenus(ByVal Sender As Object, ByVal e As clsPictureFTPListview.EnableMenusEventArgs)
        RaiseEvent EnableMenus(Sender, e)
    End Sub

    Protected Sub RaiseDeleteLVItems(ByVal Sender As Object, ByVal e As System.EventArgs)
        RaiseEvent DeleteLVItems(Sender, e)
    End Sub

    ''' <summary>
    ''' Wird von Watcher direkt aufgerufen.
    ''' </summary>
    ''' <param name="FTPProps"></param>
    ''' <param name="OldF"></param>
    ''' <param name="isFolder"></param>
    ''' <param name="isFile"></param>
    ''' <remarks></remarks>
    Public Function UpdateLVItem(ByVal FTPProps As clsFTPWebDav.FTPProps, Optional ByVal OldF As String = "", Optional ByVal isFolder As Boolean = False, Optional ByVal isFile As Boolean = False) As ListViewItem

        ' Each extension carries a leading dot and the list ends in a dot; the lookup searches
        ' Extension & ".", so ".jpe." matches but ".jp." does not.
        Dim GraphicsEx As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(_ShowRaw, _RawExtension, "") & "."
        Dim ErrCount As Integer

        gStatus = "clsPictureFTPListview.UpdateLVItem Start"
        Dim Item As ListViewItem = Nothing
        Dim r As Rectangle
        Dim objProps As LVItemProps

        Dim F = FTPProps.FullUri.ToString
        Dim FileName = FTPProps.File

        ' Without extFileInfo the size is 0, which later sends picture files to the InsertFile
        ' branch.
        Dim Size As Long = If(FTPProps.extFileInfo Is Nothing, 0, FTPProps.extFileInfo.Size)


        If gShutdown Then Return Nothing
        If String.IsNullOrEmpty(F) Then
            Throw New ApplicationException("ucPictureListview.UpdateLVItem: FileName is empty!")
        End If
        ' With no old name the current name is used as the lookup key, so a plain update finds the
        ' item under its own name.
        If OldF = "" Then OldF = F

        Dim objUpdateFTPLVItemCallBack As UpdateFTPLVItemCallBack
        If Me.InvokeRequired Then
            objUpdateFTPLVItemCallBack = New UpdateFTPLVItemCallBack(AddressOf UpdateFTPLVItem)
            ' Re-runs the whole method on the UI thread with the same arguments and returns its
            ' result, so everything below runs on the UI thread.
            Return CType(Me.Invoke(New Func(Of ListViewItem)(Function() UpdateLVItem(FTPProps, OldF, isFolder, isFile))), ListViewItem)
        End If

        Dim Extension = Path.GetExtension(FileName).ToLower

        SetStatusLabel(ClsGlobal.GetLang("Update", "Update Datei ", "general") & F)

        ' The picture branch needs an extension and extFileInfo of type File; the raw extension is
        ' accepted before the list check, and any other unknown extension jumps to InsertFile.
        If Not Extension = "" AndAlso Not FTPProps.extFileInfo Is Nothing AndAlso FTPProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.File Then
            If _ShowRaw AndAlso Extension = _RawExtension Then
            ElseIf GraphicsEx.IndexOf(Extension & ".") = -1 Then
                GoTo InsertFile
            End If

            ' Zero-size pictures are handled like non-picture entries.
            If Size <= 0 Then GoTo InsertFile

            ' The loop exists only for retries after exceptions; success leaves it through the
            ' Exit While inside Try, and a handled failure leaves it after the Catch.
            While True
                Try
                    If Me.VirtualMode Then
                        ' In virtual mode items live in myCache; otherwise they are found in Items
                        ' by Name, which holds the full name.
                        If myCache.Contains(OldF) Then
                            Item = myCache(OldF)
                        Else
                            Item = Nothing
                        End If
                    Else
                        Item = Me.Items(OldF)
                    End If
                    If Item Is Nothing Then
                        Item = InsertLVItem(FTPProps, True, True, False, Nothing, Nothing, isFolder, isFile)
                    ElseIf Not ClsGlobal.colstrLVItemNotUpdate.Contains(OldF) Then
                        objProps = Item.Tag

                        ' The old image and its size are kept while the file size and name take
                        ' the new values.
                        clsGrafics.SetLVItemProps(Item, objProps.Img, objProps.Size, Size, F, objProps.Number, False, False)


                        ' Subitems are cleared here and rebuilt by AddLVSubItems below, so columns
                        ' are not duplicated.
                        Item.SubItems.Clear()
                        Item.Name = F
                        Item.Text = FileName


                        DirectCast(Item, FTPLVItem).FTPProps = FTPProps


                        ' Only items with their own thumbnail (index above 1) get fresh images,
                        ' written into their existing slots so the lists do not grow; placeholders
                        ' at indexes 0 and 1 stay as they are.
                        If Item.ImageIndex > 1 Then
                            Dim n1 As Image = Nothing
                            Dim n2 As Image = Nothing


                            clsFTPWebDav.GetThumbsOfFTPProps(FTPProps, n1, n2, True)
                            Me.SmallImageList.Images(Item.ImageIndex) = n2
                            Me.LargeImageList.Images(Item.ImageIndex) = n1
                            DrawLVItem(Item, True)

                        End If

                        AddLVSubItems(Item)
                        SetLVToolTipText(Item)

                        ' In virtual mode only a visible item is redrawn.
                        If Me.VirtualMode Then
                            r = Item.Bounds
                            If r.IntersectsWith(Me.ClientRectangle) Then
                                Me.RedrawItems(Item.Index, Item.Index, False)
                            End If
                        End If


                        ' The unsaved entry under the old key is dropped and added again for the
                        ' item only when it has an image.
                        If colUnsavedItems.Contains(OldF) Then
                            colUnsavedItems.Remove(OldF)
                            If objProps.Img Is Nothing Then
                            Else
                                colUnsavedItems.Add(New clsCol.CheckedItem(Item))
                            End If
                        End If

                        ' The checked entry stays but takes the new name.
                        If ColChecked.Contains(OldF) Then
                            Dim objChecked = ColChecked(OldF)
                            objChecked.FileName = F
                        End If
                    Else
                        ClsGlobal.colstrLVItemNotUpdate.Remove(OldF)

                    End If
                    Exit While
                Catch ex As Exception When Not ex.GetType() Is GetType(ApplicationException)
                    ErrCount += 1
                    Thread.Sleep(500)
                    If ErrCount <= 20 Then
                        If ErrCount > 16 Then
                            If MessageBox.Show(String.Format(ClsGlobal.GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbNewLine &
                                                                    "Zugriff wiederholen?", "general"), F), "Error reading file",
                                                                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                Continue While
                            End If

                            clsErrorHandling.HandleError(ex)

                        Else
                            Continue While
                        End If
                    Else
                        clsErrorHandling.HandleError(ex)
                    End If
                    Item = Nothing
                End Try

                Exit While
            End While

            Return Item
        End If
' Reached for folders, non-picture files, zero-size pictures and entries without extFileInfo.
InsertFile:
        ' An entry that has extFileInfo is updated or inserted; one without it is treated as gone,
        ' and its item is removed.
        If Not FTPProps.extFileInfo Is Nothing Then
            If Me.VirtualMode Then
                If myCache.Contains(OldF) Then
                    Item = myCache(OldF)
                Else
                    Item = Nothing
                End If
            Else
                Item = Me.Items(OldF)
            End If

            If Item Is Nothing Then
                ' New non-picture entries are only inserted when subfolders are shown; otherwise
                ' Nothing is returned.
                If _ShowSubfolders Then
                    Item = InsertLVItem(FTPProps, True, True, True, Nothing, Nothing, False, False)
                End If
            ElseIf Not ClsGlobal.colstrLVItemNotUpdate.Contains(OldF) Then
                ' The props are reset to no image, zero size and number -1.
                clsGrafics.SetLVItemProps(Item, Nothing, New Size(0, 0), 0, F, -1, False, False)

                Item.SubItems.Clear()
                Item.Name = F
                Item.Text = FileName


                DirectCast(Item, FTPLVItem).FTPProps = FTPProps

                ' Folders containing pictures keep their current image; all others get index 0.
                If DirectCast(Item, FTPLVItem).FTPProps.hasPictureFiles Then
                Else
                    Item.ImageIndex = 0
                End If

                If Not FTPProps.extFileInfo Is Nothing Then
                    ' Four subitems are added: the date in the second column and blanks in the
                    ' other three.
                    Item.SubItems.Add("")
                    Item.SubItems.Add(FTPProps.extFileInfo.Date.ToString)
                    Item.SubItems.Add("")
                    Item.SubItems.Add("")
                    SetLVToolTipText(Item)
                End If
            Else
                ClsGlobal.colstrLVItemNotUpdate.Remove(OldF)
            End If
        ElseIf Me.VirtualMode AndAlso myCache.Contains(OldF) OrElse Not Me.VirtualMode AndAlso Not Me.Items(OldF) Is Nothing Then
            If Not ClsGlobal.colstrLVItemNotUpdate.Contains(OldF) Then
                ' The item and its unsaved, checked and selected entries are all dropped under the
                ' old key, so none of them points to a removed item.
                RemoveByKey(OldF)
                If _colUnsavedItems.Contains(OldF) Then
                    _colUnsavedItems.Remove(OldF)
                End If
                If _colChecked.Contains(OldF) Then
                    _colChecked.Remove(OldF)
                End If
                If _colSelected.Contains(OldF) Then
                    _colSelected.Remove(OldF)
                End If
            End If
        End If

        Return Item
    End Function

    Private delegate Sub UpdateFTPLVItemCallBack(ByVal F As String, ByVal OldF As String)
    ''' <summary>
    ''' Matches the signature of InsertLVItem so the call can be marshalled through Invoke.
    ''' </summary>
    Private delegate Function InsertFTPLVItemImgCallback(ByRef Img As Image, ByVal ftpProps As clsFTPWebDav.FTPProps,
                                                      ByVal sort As Boolean, ByVal UpdateVCache As Boolean,
                                                      ByVal blnLoadIfvisible As Boolean,
                                                      ByRef LargeImage As Image, ByRef SmallImage As Image,
                                                      ByVal F As String, ByVal blnNoMultiTask As Boolean) As ListViewItem


    ''' <summary>
    ''' Setzt einen Bild für das Panel oder das Verzeichnis
    ''' </summary>
    ''' <param name="Img">Bild für das Verzeichnis/Panel</param>
    ''' <param name="ftpProps"></param>
    ''' <param name="sort"></param>
    ''' <param name="UpdateVCache"></param>
    ''' <param name="blnLoadIfvisible"></param>
    ''' <param name="LargeImage"></param>
    ''' <param name="SmallImage"></param>
    ''' <param name="F"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertLVItem(ByRef Img As Image, ByVal ftpProps As clsFTPWebDav.FTPProps,
                          Optional ByVal sort As Boolean = False, Optional ByVal UpdateVCache As Boolean = True,
                          Optional ByVal blnLoadIfvisible As Boolean = False,
                          Optional ByRef LargeImage As Image = Nothing, Optional ByRef SmallImage As Image = Nothing,
                          Optional ByVal F As String = Nothing, Optional ByVal blnNoMultiTask As Boolean = False) As ListViewItem
        gStatus = "clsPictureFTPListview.InsertLVItemImg Start"

        Dim Extension As String, FileName As String, Item As ListViewItem = Nothing

        ' F defaults to the full URI string and becomes the item's key and Name.
        If F Is Nothing Then F = ftpProps.FullUri.ToString

        If Me.InvokeRequired Then
            Dim objUpdateLVItemCallback As InsertFTPLVItemImgCallback = New InsertFTPLVItemImgCallback(AddressOf InsertLVItem)
            Return CType(Me.Invoke(objUpdateLVItemCallback, New Object() {Img, ftpProps, sort, UpdateVCache, blnLoadIfvisible, LargeImage, SmallImage, F, blnNoMultiTask}), ListViewItem)
        End If

        ' Multithreading is switched off for the whole insert and restored at the end, so an
        ' immediate DrawLVItem below raises and lowers the drawing counter itself.
        Dim blnMT = _blnMultiThread
        _blnMultiThread = False

        Extension = Path.GetExtension(F).ToLower
        FileName = Path.GetFileName(F)

        ' A new item is made only if the key is absent: in normal mode from Items and _colChecked,
        ' in virtual mode from myCache and _colSelected. Otherwise Item stays Nothing, nothing
        ' below runs and Nothing is returned.
        If Not Me.VirtualMode AndAlso Not Me.Items.ContainsKey(F) AndAlso (_colChecked.Count = 0 OrElse Not _colChecked.Contains(F)) OrElse
           Me.VirtualMode AndAlso Not myCache.Contains(F) AndAlso (_colSelected.Count = 0 OrElse Not _colSelected.Contains(F)) Then
            SetStatusLabel(ClsGlobal.GetLang("Insert", "Füge ein", "general") & " " & F)
            Item = New FTPLVItem(FileName)
            ' Img must not be Nothing here, since its Size is read.
            clsGrafics.SetLVItemProps(Item, Img, Img.Size, If(File.Exists(F), FileLen(F), 0), F, -1, False, False)
            Item.Name = F
            ' File and extFileInfo are set on the cloned props stored with the item, not on
            ' ftpProps itself.
            DirectCast(Item, FTPLVItem).FTPProps = ftpProps.Clone
            DirectCast(Item, FTPLVItem).FTPProps.File = FileName
            DirectCast(Item, FTPLVItem).FTPProps.extFileInfo = Nothing
            ' Every new item starts in the unsaved collection.
            _colUnsavedItems.Add(New clsCol.CheckedItem(Item))
        End If


        If Not Item Is Nothing Then

            ' Without sorting the item is appended at the end.
            If Not sort Then
                If Me.VirtualMode Then
                    _myCache.Add(Item)
                Else
                    Me.Items.Add(Item)
                End If
            ElseIf Me.VirtualMode Then
                Dim I As Integer
                Dim Comp As Boolean

                ' Linear scan for the first item whose Text compares greater than FileName; for
                ' example, with a, c, e and FileName d the scan stops at I = 2 and d goes before
                ' e. If none is greater, or the list is empty, Comp stays False and the item is
                ' appended.
                For I = 0 To _myCache.Count - 1
                    Comp = _myCache(I).Text > FileName
                    If Comp Then
                        Exit For
                    End If
                Next
                If Comp Then
                    _myCache.Insert(I, Item)
                Else
                    _myCache.Add(Item)
                End If
                If Not blnLoadIfvisible Then

                    If Item.Bounds.IntersectsWith(Me.ClientRectangle) Then
                        Me.RedrawItems(Item.Index, Item.Index, False)
                    End If
                End If
                ' The virtual list only shows the new count once VirtualListSize is set; passing
                ' UpdateVCache False leaves it unchanged.
                If UpdateVCache Then Me.VirtualListSize = _myCache.Count
            Else
                Dim I As Integer
                Dim Comp As Boolean

                For I = 0 To Me.Items.Count - 1
                    Comp = Me.Items(I).Text > FileName
                    If Comp Then
                        Exit For
                    End If
                Next
                If Comp Then
                    Me.Items.Insert(I, Item)
                    If Not blnLoadIfvisible Then
                        If _LoadPicsOnScroll Then
                            Me.RedrawItems(Item.Index, Item.Index, False)
                        Else
                            OnScrollFinished(False)
                        End If
                    End If
                Else
                    Me.Items.Add(Item)
                    If Not blnLoadIfvisible Then
                        If _LoadPicsOnScroll Then
                            Me.RedrawItems(Item.Index, Item.Index, False)
                        Else
                            OnScrollFinished(False)
                        End If
                    End If
                End If

            End If
            ' Images are added only when both are given, again appended together so one index fits
            ' both lists.
            If Not LargeImage Is Nothing AndAlso Not SmallImage Is Nothing Then
                Me.LargeImageList.Images.Add(LargeImage)
                Me.SmallImageList.Images.Add(SmallImage)
                Item.ImageIndex = Me.LargeImageList.Images.Count - 1
            End If

            AddLVSubItems(Item)

            SetLVToolTipText(Item)

            ' Immediate drawing needs all of these: it was requested, no drawing is in progress,
            ' pictures are not loaded on scroll, and the item is visible.
            If blnLoadIfvisible Then
                If clsGrafics.IsDrawing <= 0 AndAlso Not _LoadPicsOnScroll Then
                    If Me.ClientRectangle.IntersectsWith(Item.Bounds) Then
                        _Scroll = -1
                        DrawLVItem(Item, , blnNoMultiTask)
                    End If
                End If
            End If

            ' Newly inserted items are marked with a cyan background.
            Item.BackColor = Color.Cyan
        End If

        _blnMultiThread = blnMT

        Return Item
    End Function

End Class
