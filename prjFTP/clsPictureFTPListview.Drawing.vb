' Adapts the picture list view to remote FTP/WebDav entries, each shown as an FTPLVItem keyed by
' "UserName@FullUri". DrawLVItem builds thumbnails or folder images for remote items that have no
' image in their tag and defers all other items to the base drawing. UpdateLVItem and InsertLVItem
' first marshal onto the UI thread with Invoke. UpdateLVItem then re-keys and refreshes an
' existing item or inserts a new one, and removes the item when its entry has no extended info.
' Both image lists are always appended together, so one ImageIndex addresses matching slots in
' both.
Imports System.Windows.Forms

Imports System.Drawing
Imports System.IO

Imports PictureListView
Imports LibBrabeTro


Partial Public Class clsPictureFTPListview
Inherits ucPictureListview


    ''' <summary>
    ''' Handles only FTPLVItems whose tag holds no image and that have no image assigned yet, or
    ''' when Refresh is set; every other item falls through to the base drawing.
    ''' </summary>
    Public Overrides Sub DrawLVItem(ByRef Item As System.Windows.Forms.ListViewItem, Optional ByVal Refresh As Boolean = False, Optional ByVal blnNoMultiTask As Boolean = False)

    Dim d As LVItemProps = DirectCast(Item.Tag, LVItemProps)


    If TypeOf Item Is FTPLVItem AndAlso Not d Is Nothing AndAlso d.Img Is Nothing Then

      If Item.ImageIndex = -1 OrElse Refresh Then

        gStatus = "clsPictureFTPListview.DrawLVItem LoadImages DataLVItem: " & Item.Name

        Dim FTPProps As clsFTPWebDav.FTPProps = DirectCast(Item, FTPLVItem).FTPProps


          Try

            ' Setting the wait cursor and incrementing the drawing counter is undone in the
            ' Finally block, so a failed thumbnail fetch still rebalances the counter.
            Me.Cursor = Cursors.WaitCursor
            clsGrafics.INCIsDrawing()
            Dim img As Image = Nothing
            Dim SmallImg As Image = Nothing

            If Not FTPProps.FullUri Is Nothing AndAlso Not FTPProps.FullUri.ToString = "" Then

              If img Is Nothing Then


                ' An entry counts as a file if its extended info says Normal or if File is
                ' non-empty; anything else is drawn as a folder image.
                If (Not FTPProps.extFileInfo Is Nothing AndAlso FTPProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.Normal) OrElse _
                   (Not FTPProps.File = "") Then

                  gStatus = "clsPictureFTPListview.DrawLVItem GetthumbsofftpProps"

                    ' When drawing is suppressed and this is not a refresh, the image already at
                    ' index 2 of both lists is reused instead of fetching a thumbnail from the
                    ' server.
                    If Not Refresh AndAlso _blnDontDrawItemFTPWebDav Then
                        img = LargeImageList.Images(2)
                        SmallImg = SmallImageList.Images(2)
                    Else
                        clsFTPWebDav.GetThumbsOfFTPProps(FTPProps, img, SmallImg, False)
                    End If

                Else

                  gStatus = "clsPictureFTPListview.DrawLVItem GetPictureFolderImage"

                    If Not Refresh AndAlso _blnDontDrawItemFTPWebDav Then
                        img = LargeImageList.Images(0)
                        SmallImg = SmallImageList.Images(0)
                    Else
                        ' The last argument uses integer division; with a ThumbSize of 160 it is
                        ' 8. The small image is always derived from the large one at 32 pixels.
                        img = clsFTPWebDav.GetPictureFolderImage(clsGrafics.ThumbSize, FTPProps, clsGrafics.bgImage, 4, clsGrafics.ThumbSize \ 20)
                        SmallImg = clsGrafics.GetThumb(32, img, False)
                    End If

                End If

              End If

              If Not img Is Nothing Then
                Try
                  ' Both lists grow by one together, so Count - 1 of the large list is also the
                  ' new small-list slot; with 5 images already present the item gets index 5.
                  Me.LargeImageList.Images.Add(img)
                  Me.SmallImageList.Images.Add(SmallImg)

                  Item.ImageIndex = Me.LargeImageList.Images.Count - 1

                  UpdateUnsavedChecked(Item)

                Catch ex As Exception

                  Try
                    gLog.WriteException(ex, TraceEventType.Error, "clsPictureFTPListview.DrawLVItem")
                  Catch
                  End Try

                End Try

              Else
                ' With no image produced, the item falls back to the image at index 0.
                Item.ImageIndex = 0
              End If

            End If

          Catch ex As Exception

            ' Errors whose message contains "Server Timeout!" propagate to the caller; all other
            ' errors are only logged, and drawing continues.
            If ex.Message.IndexOf("Server Timeout!") <> -1 Then
              Throw ex
            Else
              gLog.WriteException(ex, TraceEventType.Error, MakeErrText(ex, "clsPictureFTPListview.DrawLVItem", False))
            End If

          Finally

            Me.Cursor = Cursors.Default
            clsGrafics.DECIsDrawing()
          End Try
          ' Leaving here keeps the base class from drawing this item a second time.
          Exit Sub


      End If

    End If


    gStatus = "clsPictureFTPListview.DrawLVItem LoadImages LVItem: " & Item.Name


    Try

      ' The drawing counter is bracketed here only when not multithreaded or when the caller
      ' forbids multitasking.
      If Not _blnMultiThread OrElse blnNoMultiTask Then
        clsGrafics.INCIsDrawing()
      End If

      MyBase.DrawLVItem(Item, Refresh, blnNoMultiTask)

    Finally

      If Not _blnMultiThread OrElse blnNoMultiTask Then
        clsGrafics.DECIsDrawing()
      End If

    End Try


  End Sub

  Public Overrides Sub Sort(ByVal Column As Integer, Optional ByVal blnRepeat As Boolean = False)

    MyBase.Sort(Column, blnRepeat)

  End Sub

  Protected Sub RaiseEnableMenus(ByVal Sender As Object, ByVal e As EnableMenusEventArgs)
    RaiseEvent EnableMenus(Sender, e)
  End Sub

  Protected Sub RaiseDeleteLVItems(ByVal Sender As Object, ByVal e As System.EventArgs)
    RaiseEvent DeleteLVItems(Sender, e)
  End Sub

    ''' <summary>
    ''' OldF is the key that locates the existing item and defaults to the new key; a rename passes
    ''' the old key so the item can be found and re-keyed to FileName.
    ''' </summary>
    Overloads Function UpdateLVItem(ByVal FTPProps As clsFTPWebDav.FTPProps, Optional ByVal OldF As String = "", Optional ByVal isFolder As Boolean = False, Optional ByVal isFile As Boolean = False) As System.Windows.Forms.ListViewItem
        gStatus = "clsPictureFTPListview.UpdateLVItem Start"

        ' Each extension is followed by a dot, so looking up Ext & "." matches whole entries; for
        ' example ".png" is found as ".png.".
        Dim ImageExtensions As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(_ShowRaw, _RawExtension, "") & "."

        Dim i As Integer
        Dim LVItem As System.Windows.Forms.ListViewItem = Nothing
        Dim FileName As String = FTPProps.Credentials.UserName & "@" & FTPProps.FullUri.ToString
        Dim Fil As String = FTPProps.File
        Dim Size As Long = If(FTPProps.extFileInfo Is Nothing, 0, FTPProps.extFileInfo.Size)
        Dim Ext As String

        ' Returns Nothing during shutdown without touching the list.
        If gShutdown Then Return Nothing

        If FileName = "" Then Throw New ApplicationException("ucPictureListview.UpdateLVItem: FileName is empty!")
        If OldF = "" Then OldF = FileName

        ' Re-enters on the UI thread and returns the item produced there.
        If InvokeRequired Then
            Return Invoke(New Func(Of ListViewItem)(Function() UpdateLVItem(FTPProps, OldF, isFolder, isFile)))
        End If

        Ext = IO.Path.GetExtension(Fil).ToLower

        SetStatusLabel(GetLang("Update", "Update Datei ", "general") & FileName)

        ' Only normal files with an extension take the image path; the raw extension is accepted
        ' when _ShowRaw is set, and other extensions jump to CheckFolder.
        If Ext <> "" AndAlso _
           Not FTPProps.extFileInfo Is Nothing AndAlso _
           FTPProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.Normal Then

            If _ShowRaw AndAlso Ext = _RawExtension Then
            ElseIf ImageExtensions.IndexOf(Ext & ".") = -1 Then
                GoTo CheckFolder
            End If


            ' Zero-size files are treated like folders and go to CheckFolder.
            If Size > 0 Then

                ' Errors other than ApplicationException are retried after 500 ms. Attempts 1 to
                ' 16 retry silently, attempts 17 to 20 ask the user, and attempt 21 gives up and
                ' returns Nothing.
                Do

                    Try

                        If VirtualMode Then
                            If myCache.Contains(OldF) Then
                                LVItem = myCache.Item(OldF)
                            Else
                                LVItem = Nothing
                            End If
                        Else
                            LVItem = Items.Item(OldF)
                        End If

                        If Not LVItem Is Nothing Then

                            ' A key in colstrLVItemNotUpdate suppresses exactly one update: the
                            ' key is removed and the item is left as it is.
                            If Not colstrLVItemNotUpdate.Contains(OldF) Then

                                Dim d As LVItemProps = DirectCast(LVItem.Tag, LVItemProps)

                                ' The item keeps its current image, dimensions and number; only
                                ' the byte size and the key change.
                                clsGrafics.SetLVItemProps(LVItem, d.Img, d.Size, Size, FileName, d.Number, False, False)

                                LVItem.SubItems.Clear()

                                LVItem.Name = FileName
                                LVItem.Text = Fil

                                DirectCast(LVItem, FTPLVItem).FTPProps = FTPProps

                                ' Only slots above 1 are replaced in place; indices 0 and 1 are
                                ' shared by many items, and replacing in place leaves every other
                                ' item's index valid.
                                If LVItem.ImageIndex > 1 Then

                                    Dim img As Image = Nothing
                                    Dim SmallImg As Image = Nothing
                                    clsFTPWebDav.GetThumbsOfFTPProps(FTPProps, img, SmallImg, True)

                                    Me.SmallImageList.Images.Item(LVItem.ImageIndex) = SmallImg
                                    Me.LargeImageList.Images.Item(LVItem.ImageIndex) = img

                                    ' Redraws with Refresh set, so the item is drawn again even
                                    ' though it already has an image index.
                                    DrawLVItem(LVItem, True, False)

                                End If

                                AddLVSubItems(LVItem, Nothing)
                                SetLVToolTipText(LVItem)

                                If VirtualMode Then
                                    ' In virtual mode the item is redrawn only if it is visible.
                                    If LVItem.Bounds.IntersectsWith(Me.ClientRectangle) Then Me.RedrawItems(LVItem.Index, LVItem.Index, False)
                                End If

                                ' The unsaved entry under the old key is dropped and re-added for
                                ' this item only if the item had an image.
                                If colUnsavedItems.Contains(OldF) Then

                                    colUnsavedItems.Remove(OldF)
                                    If d.Img IsNot Nothing Then colUnsavedItems.Add(New clsCol.CheckedItem(LVItem, Nothing, Nothing))

                                End If

                                ' A checked entry keeps its place and gets only the new key as its
                                ' file name.
                                If ColChecked.Contains(OldF) Then
                                    Dim z As clsCol.CheckedItem = ColChecked.Item(OldF)
                                    z.FileName = FileName
                                End If

                            Else
                                colstrLVItemNotUpdate.Remove(OldF)
                            End If

                        Else

                            ' An unknown key becomes a new item, inserted in sorted position.
                            LVItem = InsertLVItem(FTPProps, True, True, False, Nothing, Nothing, isFolder, isFile)

                        End If

                        Exit Do

                    Catch ex As Exception When Not ex.GetType Is GetType(ApplicationException)

                        i += 1

                        Threading.Thread.Sleep(500)

                        If i <= 20 Then

                            If i > 16 Then
                                If MessageBox.Show(String.Format(GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbCrLf & "Zugriff wiederholen?", "general"), FileName), "Error reading file", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                Else
                                    HandleError(ex, "")
                                    LVItem = Nothing
                                    Exit Do
                                End If
                            End If

                        Else
                            HandleError(ex, "")
                            LVItem = Nothing
                            Exit Do
                        End If

                    End Try

                Loop

            Else
                GoTo CheckFolder
            End If

        Else
' Reached by folders, files without a recognised image extension, and zero-size files.
CheckFolder:


            ' Entries with extended info are updated or inserted; entries without it are removed
            ' from the view.
            If Not FTPProps.extFileInfo Is Nothing Then

                If VirtualMode Then
                    If myCache.Contains(OldF) Then
                        LVItem = myCache.Item(OldF)
                    Else
                        LVItem = Nothing
                    End If
                Else
                    LVItem = Items.Item(OldF)
                End If

                If Not LVItem Is Nothing Then

                    If Not colstrLVItemNotUpdate.Contains(OldF) Then

                        ' Resets the tag to no image, zero size and number -1.
                        clsGrafics.SetLVItemProps(LVItem, Nothing, New Drawing.Size(0, 0), 0, FileName, -1, False, False)

                        LVItem.SubItems.Clear()

                        LVItem.Name = FileName
                        LVItem.Text = Fil

                        DirectCast(LVItem, FTPLVItem).FTPProps = FTPProps

                        ' A folder holding pictures keeps its current ImageIndex; any other entry
                        ' gets index 0.
                        If DirectCast(LVItem, FTPLVItem).FTPProps.hasPictureFiles() Then
                        Else
                            LVItem.ImageIndex = 0
                        End If


                        If Not FTPProps.extFileInfo Is Nothing Then

                            ' Only the second subitem carries data, the date; the other columns
                            ' stay blank.
                            LVItem.SubItems.Add("")
                            LVItem.SubItems.Add(FTPProps.extFileInfo.Date.ToString)
                            LVItem.SubItems.Add("")
                            LVItem.SubItems.Add("")
                            SetLVToolTipText(LVItem)

                        End If

                    Else
                        colstrLVItemNotUpdate.Remove(OldF)
                    End If

                ElseIf _ShowSubfolders Then
                    ' Unknown folders are inserted only when subfolders are shown.
                    LVItem = InsertLVItem(FTPProps, True, True, True, Nothing, Nothing, False, False)
                End If

            Else

                If VirtualMode Then

                    ' Leaving here returns Nothing because nothing is shown under OldF.
                    If Not myCache.Contains(OldF) Then Exit Function

                Else

                    If Items.Item(OldF) Is Nothing Then Exit Function

                End If

                If Not colstrLVItemNotUpdate.Contains(OldF) Then

                    ' Removes the item and also drops its key from the unsaved, checked and
                    ' selected collections.
                    RemoveByKey(OldF)

                    If _colUnsavedItems.Contains(OldF) Then _colUnsavedItems.Remove(OldF)
                    If _colChecked.Contains(OldF) Then _colChecked.Remove(OldF)
                    If _colSelected.Contains(OldF) Then _colSelected.Remove(OldF)

                End If

            End If


        End If

        Return LVItem

    End Function

    ''' <summary>
    ''' F is the item key and defaults to "UserName@FullUri". Img must not be Nothing, because its
    ''' Size is read when the tag is set.
    ''' </summary>
    Overloads Function InsertLVItem(ByRef Img As Image, ByVal ftpProps As clsFTPWebDav.FTPProps, Optional ByVal sort As Boolean = False, Optional ByVal UpdateVCache As Boolean = True, Optional ByVal blnLoadIfvisible As Boolean = False, Optional ByRef LargeImage As Image = Nothing, Optional ByRef SmallImage As Image = Nothing, Optional ByVal F As String = Nothing, Optional ByVal blnNoMultiTask As Boolean = False) As ListViewItem
        gStatus = "clsPictureFTPListview.InsertLVItemImg Start"

        Dim Ext As String
        Dim Fil As String
        Dim ExtInfo As clsFTPWebDav.ExtFileInfo
        Dim i As Integer
        Dim LVItem As ListViewItem = Nothing

        If F Is Nothing Then F = ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString

        If InvokeRequired Then
            ' ByRef parameters cannot be used inside a lambda in Visual Basic, so they are copied
            ' to locals; values the UI-thread call writes back to them do not reach this caller.
            Dim tImg As Image = Img, tLarge As Image = LargeImage, tSmall As Image = SmallImage
            Return Invoke(New Func(Of ListViewItem)(Function() InsertLVItem(tImg, ftpProps, sort, UpdateVCache, blnLoadIfvisible, tLarge, tSmall, F, blnNoMultiTask)))
        End If

        ' Multithreading is switched off while inserting and restored before returning, so any
        ' DrawLVItem called from here brackets the drawing counter itself.
        Dim blnMultiThread As Boolean = _blnMultiThread
        _blnMultiThread = False

        Ext = IO.Path.GetExtension(F).ToLower
        Fil = IO.Path.GetFileName(F)

        ' Without virtual mode, a key that is not yet listed and not checked is inserted;
        ' otherwise the item is left unchanged and Nothing is returned.
        If Not VirtualMode Then
            If Not Items.ContainsKey(F) Then
                If _colChecked.Count = 0 OrElse Not _colChecked.Contains(F) Then
                    GoTo InsertIt
                End If
            End If
        End If

        ' In virtual mode, insertion requires the key to be absent from the cache and not
        ' selected.
        If VirtualMode AndAlso _
           Not myCache.Contains(F) AndAlso _
           (_colSelected.Count = 0 OrElse _
           Not _colSelected.Contains(F)) Then

InsertIt:

        SetStatusLabel(GetLang("Insert", "Füge ein", "general") & " " & F)

        LVItem = New FTPLVItem(Fil)

        If Not ftpProps Is Nothing Then
            ' The byte size comes from a server lookup and is 0 when no extended info is returned.
            ExtInfo = clsFTPWebDav.FileExistsExt(ftpProps, "")
        Else
            ExtInfo = Nothing
        End If

        clsGrafics.SetLVItemProps(LVItem, Img, Img.Size, If(Not ExtInfo Is Nothing, ExtInfo.Size, 0), F, -1, False, False)
        LVItem.Name = F

        ' The item stores the result of Clone, then sets File to the key's file name and clears
        ' extFileInfo.
        DirectCast(LVItem, FTPLVItem).FTPProps = ftpProps.Clone

        DirectCast(LVItem, FTPLVItem).FTPProps.File = Fil
        DirectCast(LVItem, FTPLVItem).FTPProps.extFileInfo = Nothing

            ' Every new item is registered as unsaved.
            _colUnsavedItems.Add(New clsCol.CheckedItem(LVItem, Nothing, Nothing))

      If Not sort Then

            If VirtualMode Then
                _myCache.Add(LVItem)
            Else
                Items.Add(LVItem)
            End If

      Else

            If VirtualMode Then

        ' A linear scan finds the first item whose Text sorts after Fil; with texts "a.jpg" and
        ' "c.jpg" and Fil "b.jpg", i is 1. If no text sorts after Fil, i equals Count and the item
        ' is appended.
        For i = 0 To _myCache.Count - 1
          If _myCache.Item(i).Text > Fil Then Exit For
        Next

        If i < _myCache.Count Then
          _myCache.Insert(i, LVItem)
        Else
          _myCache.Add(LVItem)
        End If

        If blnLoadIfvisible Then
        Else
          If LVItem.Bounds.IntersectsWith(Me.ClientRectangle) Then Me.RedrawItems(LVItem.Index, LVItem.Index, False)
        End If

                ' Callers inserting many items can pass UpdateVCache False and set VirtualListSize
                ' once at the end.
                If UpdateVCache Then VirtualListSize = _myCache.Count
            Else


                For i = 0 To Items.Count - 1
          If Items.Item(i).Text > Fil Then Exit For
        Next

        If i < Items.Count Then
          Items.Insert(i, LVItem)
                    If Not blnLoadIfvisible Then
                        ' When pictures load on scroll, only this row is redrawn; otherwise the
                        ' scroll-finished handling runs.
                        If _LoadPicsOnScroll Then
                            RedrawItems(LVItem.Index, LVItem.Index, False)
                        Else
                            OnScrollFinished(False)
                        End If
                    End If
        Else
          Items.Add(LVItem)
                    If Not blnLoadIfvisible Then
                        If _LoadPicsOnScroll Then
                            RedrawItems(LVItem.Index, LVItem.Index, False)
                        Else
                            OnScrollFinished(False)
                        End If
                    End If
        End If
            End If
      End If

      ' Images are added only when both sizes are given, so the two lists stay the same length.
      If Not LargeImage Is Nothing AndAlso Not SmallImage Is Nothing Then

        LargeImageList.Images.Add(LargeImage)
        SmallImageList.Images.Add(SmallImage)

        LVItem.ImageIndex = LargeImageList.Images.Count - 1

      End If

            AddLVSubItems(LVItem, Nothing)
            SetLVToolTipText(LVItem)

            ' Draws the new item at once only if it is visible, no drawing is in progress and
            ' pictures are not loaded on scroll.
            If blnLoadIfvisible AndAlso clsGrafics.IsDrawing <= 0 AndAlso Not _LoadPicsOnScroll Then
                If Me.ClientRectangle.IntersectsWith(LVItem.Bounds) Then
                    _Scroll = -1
                    DrawLVItem(LVItem, , blnNoMultiTask)
                End If
            End If

      ' New items are marked with a cyan background.
      LVItem.BackColor = Color.Cyan

    End If

        _blnMultiThread = blnMultiThread

        Return LVItem

    End Function

End Class
