' Loads and refreshes thumbnails for a picture list view, and keeps its items in step with
' renamed, changed or deleted files and folders. OnScrollFinished walks the items whose bounds
' intersect the client area, sets _Scroll to -1 and calls DrawLVItem for each one. DrawLVItem
' either hands a clsThreadGetPics worker to a pooled thread or loads the picture directly through
' GetPicsForLVItem, and GetImageFromFile fills the worker's image. UpdateLVItem re-keys, rebuilds,
' inserts or removes an item, together with its entries in the unsaved, checked and selected
' collections, and SetLVToolTipText rebuilds the tooltip from the subitems. Shared state includes
' the Threads pool, the _IsDrawing and _blnESC flags, and the colstrLVItemNotUpdate skip list.
Imports System.IO
Imports System.Globalization.CultureInfo
Imports LibBrabeTro

Partial Public Class ucPictureListview
    Inherits System.Windows.Forms.ListView
    Implements IFrmLang

    ' Application, which is hosting this control
    ' True if Thumbs should be pulled from Exif
    ' True if RAW Files should be shown
    ' True if RAW thumbs saved to disk
    ' True if Pictures loaded on scroll only

    Private _IsDrawing As Boolean


    ''' <summary>
    ''' Does real work only when _Scroll is -1 or Refresh is True, so a caller outside
    ''' OnScrollFinished must set _Scroll to -1 or pass Refresh. An item whose ImageIndex is not -1
    ''' is redrawn only when Refresh is set. blnNoMultiTask forces the synchronous GetPicsForLVItem
    ''' path even when multithreading is on.
    ''' </summary>
    Public Overridable Sub DrawLVItem(ByRef Item As System.Windows.Forms.ListViewItem, Optional ByVal Refresh As Boolean = False,
                          Optional ByVal blnNoMultiTask As Boolean = False)
        gStatus = "ucPictureListview.DrawLVItem Start"

        Dim clsThreadGetPics As clsThreadGetPics = Nothing
        ' Both the key and an LVItemProps tag are required, because the tag is cast without a
        ' check and the key is used as the file or folder path.
        If String.IsNullOrEmpty(Item.Name) OrElse Item.Tag Is Nothing Then
            Throw New ApplicationException("Invalid ListViewItem!")
        End If

        Dim li As LVItemProps
        Dim thumb As Image
        If Me._Scroll = -1 OrElse Refresh Then

            Try
                ' Start Drawing
                _IsDrawing = True

                ' The thread pool is created lazily, and only when multithreading is enabled.
                If _blnMultiThread AndAlso (Threads Is Nothing) Then
                    Threads = New Collections.ObjectModel.Collection(Of clsThreadGetPics)
                End If
                ' A pending escape request cancels this single draw and is then cleared, so the
                ' next call draws normally again.
                If Not _blnESC Then
                    gStatus = "ucPictureListview.DrawLVItem If Item.ImageIndex = -1 OrElse Refresh Then"
                    If Item.ImageIndex = -1 OrElse Refresh Then
                        li = CType(Item.Tag, LVItemProps)
                        Cursor = Cursors.WaitCursor
                        SetStatusLabel(ClsGlobal.GetLang("GetPicture", "Hole Thumb für ", "general") & Item.Name)
                        ' Virtual mode always takes the synchronous path, even with multithreading
                        ' on.
                        If Not blnNoMultiTask AndAlso
                           Me._blnMultiThread AndAlso
                           Not VirtualMode Then
                            gStatus = "ucPictureListview.DrawLVItem Multithread"
                            Dim myItemFound As Boolean
                            ' Recycles the first worker that reports Finished by taking it out of
                            ' the pool and clearing the flag, so it is re-added below as busy.
                            ' Removing inside the loop is fine only because Exit For follows
                            ' straight away. With no finished worker, a new one is created, so the
                            ' pool grows without limit.
                            For counter As Integer = 0 To Threads.Count - 1
                                clsThreadGetPics = Threads(counter)
                                If clsThreadGetPics.Finished Then
                                    Threads.Remove(clsThreadGetPics)
                                    clsThreadGetPics.Finished = False
                                    myItemFound = True
                                    Exit For
                                End If
                            Next
                            If Not myItemFound Then
                                clsThreadGetPics = New clsThreadGetPics()
                            End If
                            ' Every setting is copied onto the worker before Start. img and
                            ' blnDisposeImg are reset because a recycled worker still holds the
                            ' values from its last item.
                            With clsThreadGetPics
                                .LVItem = Item
                                .Parent = Me
                                ._Thumbsize = _ThumbSize
                                .RawCommand = _RawCommand
                                .RawFastCommand = _RawFastCommand
                                .RawExt = _RawExtension
                                .RawProgram = _RawProgram
                                .SaveRawThumbs = _SaveRawThumbs
                                .ThumbsFast = _ThumbsFast
                                .Refresh = Refresh
                                .img = Nothing
                                ' blnDisposeImg stays False for images this method does not own,
                                ' such as the image cached in the item's props or the shared
                                ' DELETE resource. It is set True only where a new image is
                                ' created.
                                .blnDisposeImg = False
                                .ShowRaw = clsGrafics.ShowRaw
                            End With
                            ' When the props already hold an image, it is passed on as is and a
                            ' white item is tinted pink. The branches below turn a pink item back
                            ' to white, so pink marks items fed from the cached image.
                            If Not li.Img Is Nothing Then
                                clsThreadGetPics.img = li.Img
                                If Item.BackColor = Color.White Then
                                    Item.BackColor = Color.Pink
                                End If
                            Else
                                ' When _blnFileMulti is off, the image file is decoded on this
                                ' thread before the worker starts. When it is on, the worker
                                ' starts with no image.
                                If Not Me._blnFileMulti Then
                                    If File.Exists(li.Path) Then
                                        GetImageFromFile(li.Path, Item, clsThreadGetPics, Refresh)
                                    Else
                                        ' A key that is a folder gets a composed folder picture at
                                        ' the thumbnail size, with a margin of _ThumbSize \ 20,
                                        ' for example 8 for a size of 160. A key that is neither
                                        ' file nor folder gets the DELETE resource.
                                        If Directory.Exists(Item.Name) Then
                                            thumb = clsGrafics.GetPictureFolderImage(_ThumbSize, Item.Name, New Bitmap(clsGrafics.bgImage), 4,
                                                                                     _ThumbSize \ 20)
                                            clsThreadGetPics.img = thumb
                                            clsThreadGetPics.blnDisposeImg = True
                                        Else
                                            clsThreadGetPics.img = My.Resources.DELETE
                                        End If
                                    End If
                                Else
                                    If Item.BackColor = Color.Pink Then _
                                        Item.BackColor = Color.White
                                    clsThreadGetPics.img = Nothing
                                End If
                            End If
                            Threads.Add(clsThreadGetPics)
                            gStatus = " Multithread clsThreadGetPics.Start Count = " & Threads.Count
                            clsThreadGetPics.Start()
                        Else
                            GetPicsForLVItem(Item, Refresh)
                        End If
                    End If
                Else ' If Not _blnESC Then
                    _blnESC = False
                End If
                gStatus = "ucPictureListview.DrawLVItem SetImages to unsaved Items and checked Items " & Item.Name
                ' Runs on every path through the guarded block, including after an
                ' escape-cancelled draw, so the checked and unsaved records pick up whatever image
                ' index the item has now.
                Call UpdateUnsavedChecked(Item)

            Catch ex As Exception
                HandleError(ex, "")
            Finally
                _IsDrawing = False
                Me.Cursor = Cursors.Default
            End Try
        End If

        ' Messages are pumped only in single-threaded, non-virtual mode without load-on-scroll,
        ' with a hosting application set and clsGrafics.IsDrawing at 1 or below. Failures here are
        ' only logged, and a failure of the logging itself is swallowed.
        Try
            If clsGrafics.IsDrawing <= 1 Then
                If Not _blnMultiThread OrElse blnNoMultiTask Then
                    If Not _LoadPicsOnScroll Then
                        If Not VirtualMode Then
                            If _Application IsNot Nothing Then
                                DoEvents(0)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Try
                gLog.WriteException(ex, TraceEventType.Error, MakeErrText(ex, "ucPictureListview.DrawLVItem", False))
            Catch
            End Try
        End Try
        gStatus = "ucPictureListview.DrawLVItem Finished"
    End Sub

    ''' <summary>
    ''' Copies the item's current large and small images into its unsaved record, or, failing that,
    ''' into its checked record. Images are copied only when ImageIndex is above 1, so indexes 0 and
    ''' 1 are never copied; folders use index 0. An unsaved record that Undo or Redo already holds
    ''' is left untouched. The range check uses only the large image list, so both lists must have
    ''' the same count.
    ''' </summary>
    Protected Sub UpdateUnsavedChecked(ByVal item As ListViewItem)
        If item.ImageIndex > 1 Then
            If _colUnsavedItems.Contains(item.Name) Then
                Dim chkItem As clsCol.CheckedItem = _colUnsavedItems.Item(item.Name)
                If Not Undo.ContainsCheckedItem(chkItem) Then
                    If Not Redo.ContainsCheckedItem(chkItem) Then
                        If item.ImageIndex < ListViewLargeImageList.Images.Count Then
                            chkItem.largeImage = ListViewLargeImageList.Images(item.ImageIndex)
                            chkItem.smallImage = ListViewSmallImageList.Images(item.ImageIndex)
                        End If
                    End If
                End If
            ElseIf _colChecked.Contains(item.Name) Then
                Dim chkItem As clsCol.CheckedItem = _colChecked.Item(item.Name)
                If item.ImageIndex < ListViewLargeImageList.Images.Count Then
                    chkItem.largeImage = ListViewLargeImageList.Images(item.ImageIndex)
                    chkItem.smallImage = ListViewSmallImageList.Images(item.ImageIndex)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills clsThreadGetPics.img from Path and marks the image as owned. It also records the size
    ''' and byte length through SetLVItemProps, except on the fast-thumbnail path. IOExceptions are
    ''' retried with a 500 ms pause, but only when ReFresh is set: attempts 1 to 40 retry silently
    ''' (about 20 s), attempts 41 to 50 ask the user, and anything after that, or a No, raises an
    ''' ApplicationException.
    ''' </summary>
    Private Sub GetImageFromFile(ByVal Path As String,
                                 ByRef Item As System.Windows.Forms.ListViewItem,
                                 ByRef clsThreadGetPics As clsThreadGetPics, ByVal ReFresh As Boolean)
        gStatus = "ucPictureListview.GetImageFromFile Start"
        Dim counter As Integer
        Dim newFileName As String = ""
        ' The extension plus a trailing dot is searched in a dot-delimited list, so partial
        ' matches fail. For example, ".jpeg." is found but ".jp." is not. The empty-extension
        ' guard is needed because a lone "." would match anywhere.
        If Not String.IsNullOrEmpty(IO.Path.GetExtension(Path)) AndAlso
           ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(Path).ToLower & ".") <> -1 Then
            If Item.BackColor = Color.Pink Then
                Item.BackColor = Color.White
            End If
            Do
                Try
                    gStatus = "ucPictureListview.GetImageFromFile Multithread LoadImages Try " & counter
                    If Not _ThumbsFast Then
                        ' ReadWrite sharing lets a file that another process still has open for
                        ' writing be read. The decoded image is copied into a new Bitmap, because
                        ' an image from Image.FromStream needs its stream to stay open; the copy
                        ' lets the stream and source image be disposed here.
                        Using fs As New System.IO.FileStream(Path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                            Using srcImg As Image = Image.FromStream(fs, clsGrafics.UseEmbeddedColorProfile)
                                clsThreadGetPics.img = New Bitmap(srcImg)
                            End Using
                            clsThreadGetPics.blnDisposeImg = True
                            clsGrafics.SetLVItemProps(Item, Nothing, clsThreadGetPics.img.Size, fs.Length, Nothing, -1, False, False)
                            fs.Close()
                            ' Leaves from inside the Using blocks, so the stream is disposed and
                            ' the Exit Do below is never reached on this path.
                            Exit Sub
                        End Using
                    Else
                        ' The fast path returns a thumbnail and does not call SetLVItemProps here.
                        clsThreadGetPics.img = clsGrafics.GetThumbnailFast(_ThumbSize, Path, Item, False)
                        clsThreadGetPics.blnDisposeImg = True
                    End If

                Catch ex As System.IO.IOException
                    ' Without ReFresh, the first IOException still waits 500 ms and then throws.
                    counter += 1
                    System.Threading.Thread.Sleep(500)
                    If ReFresh AndAlso counter <= 50 Then
                        If counter > 40 Then
                            If MessageBox.Show(String.Format(
                                                   ClsGlobal.GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbCrLf &
                                                            "Zugriff wiederholen?", "general"), Path), "Error reading file",
                                               MessageBoxButtons.YesNo,
                                               MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                Continue Do
                            End If
                        Else
                            Continue Do
                        End If
                    End If
                    Throw New ApplicationException("ucPictureListview.DrawLVItem open Bitmap Error!", ex)
                End Try
                Exit Do
            Loop
        ElseIf (IO.Path.GetExtension(Path).ToLower = _RawExtension) Then
            Do
                Try
                    clsThreadGetPics.img = clsGrafics.GetImageRawThumb(Path, newFileName)
                    clsThreadGetPics.blnDisposeImg = True
                    clsGrafics.SetLVItemProps(Item, Nothing, clsThreadGetPics.img.Size, FileLen(Path), Nothing, -1, False, False)
                Catch ex As System.IO.IOException
                    counter += 1
                    System.Threading.Thread.Sleep(500)
                    If ReFresh AndAlso counter <= 50 Then
                        If counter > 40 Then
                            If MessageBox.Show(String.Format(
                                                   ClsGlobal.GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbCrLf &
                                                            "Zugriff wiederholen?", "general"), Path), "Error reading file",
                                               MessageBoxButtons.YesNo,
                                               MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                Continue Do
                            End If
                        Else
                            Continue Do
                        End If
                    End If
                    Throw New ApplicationException("ucPictureListview.DrawLVItem open RAW Bitmap Error!", ex)
                End Try
                Exit Do
            Loop
            ' A non-empty name returned by the raw reader is recorded in _tmpImages.
            If newFileName <> "" Then
                _tmpImages.Add(newFileName)
            End If
        Else
            ' Any other extension gets the shared DELETE resource, with blnDisposeImg left False.
            clsThreadGetPics.img = My.Resources.DELETE
        End If

    End Sub

    ''' <summary>
    ''' With owner drawing on, subitems and column headers are left to the system's default drawing.
    ''' </summary>
    Private Sub listViewDrawSubItem(ByVal sender As Object, ByVal e As DrawListViewSubItemEventArgs) _
        Handles Me.DrawSubItem
        e.DrawDefault = True
    End Sub

    Private Sub listViewDrawColumnHeader(ByVal sender As Object, ByVal e As DrawListViewColumnHeaderEventArgs) _
        Handles Me.DrawColumnHeader
        e.DrawDefault = True

    End Sub

    ''' <summary>
    ''' Raised if a File got renamed, or deleted
    ''' </summary>
    ''' <param name="F"></param>
    ''' <param name="OldF"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateLVItem(ByVal F As String, Optional OldF As String = "",
                                 Optional ByVal isFolder As Boolean = False, Optional ByVal isFile As Boolean = False) As ListViewItem
        gStatus = "ucPictureListview.UpdateLVItem Start"
        Dim fInfo As DirectoryInfo

        Dim strExt As String
        Dim Item As ListViewItem
        Dim Exts As String
        Dim FName As String
        Dim pic As LVItemProps
        Dim shortCutName As String
        Dim checkedItem As clsCol.CheckedItem
        Dim counter As Integer
        Dim Rect As Rectangle

        ' The raw extension is appended only when raw files are shown, and the closing dot lets
        ' each extension be matched with a trailing dot.
        Exts = (".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(_ShowRaw, _RawExtension, "") & ".")
        Item = Nothing
        If gShutdown Then Return Nothing

        If String.IsNullOrEmpty(F) Then Throw New ApplicationException("ucPictureListview.UpdateLVItem: FileName is empty!")
        If OldF = "" Then OldF = F

        ' Calls from other threads are re-run on the UI thread with the same arguments, and the
        ' result is passed back.
        If InvokeRequired Then
            Return DirectCast(Invoke(New Func(Of String, String, Boolean, Boolean, ListViewItem)(AddressOf UpdateLVItem),
                                     New Object() {F, OldF, isFolder, isFile}), ListViewItem)
        Else

            shortCutName = ""
            gStatus = "ucPictureListview.UpdateLVItem CheckLink"
            ' For a path containing ".lnk", ShellLink.IsShellLink may fill shortCutName. The
            ' extension, size and props path then come from that name, while the item is still
            ' keyed and labelled by F.
            If F.ToLower.IndexOf(".lnk") <> -1 Then
                Call ShellLink.IsShellLink(F, shortCutName)
            End If
            If String.IsNullOrEmpty(shortCutName) Then
                strExt = Path.GetExtension(F).ToLower
            Else
                strExt = Path.GetExtension(shortCutName).ToLower
            End If
            SetStatusLabel(ClsGlobal.GetLang("Update", "Update Datei ", "general") & F)

            FName = Path.GetFileName(F)
            If strExt <> "" AndAlso IO.File.Exists(F) Then
                If (_ShowRaw AndAlso (strExt = _RawExtension)) OrElse
                    Exts.IndexOf(String.Concat(strExt, ".")) <> -1 Then
                    If My.Computer.FileSystem.GetFileInfo(If(shortCutName <> "", shortCutName, F)).Length > 0 Then
                        ' The loop lets a failed lookup or update be retried. A successful update,
                        ' or a single insert, leaves after one pass.
                        Do
                            Try
                                If VirtualMode Then
                                    ' Virtual mode looks the item up in myCache; otherwise it is
                                    ' looked up by key in Items, which gives Nothing when the key
                                    ' is absent.
                                    If myCache.Contains(OldF) Then
                                        Item = myCache.Item(OldF)
                                    Else
                                        Item = Nothing
                                    End If
                                Else
                                    Item = Items(OldF)
                                End If
                                If Not Item Is Nothing Then
                                    ' This is needed so that we do not update same Item twice
                                    If Not colstrLVItemNotUpdate.Contains(OldF) Then
                                        pic = CType(Item.Tag, LVItemProps)
                                        If shortCutName = "" Then
                                            ' Keeps the existing cached image, picture size and
                                            ' number, and refreshes only the byte length and path.
                                            clsGrafics.SetLVItemProps(Item, pic.Img, pic.Size, FileLen(F), F, pic.Number, False, False)
                                        Else
                                            clsGrafics.SetLVItemProps(Item, pic.Img, pic.Size, FileLen(shortCutName), shortCutName, pic.Number, False, False)
                                        End If
                                        Item.SubItems.Clear()
                                        Item.Name = F
                                        Item.Text = FName
                                        ' Only items that already show a picture (ImageIndex above
                                        ' 1) are redrawn, with Refresh forced so the new file
                                        ' contents are loaded.
                                        If Item.ImageIndex > 1 Then
                                            DrawLVItem(Item, True)
                                        End If
                                        AddLVSubItems(Item)
                                        SetLVToolTipText(Item)
                                        If VirtualMode Then
                                            ' In virtual mode, only an item whose bounds intersect
                                            ' the client area is redrawn.
                                            Rect = Item.Bounds
                                            If Rect.IntersectsWith(ClientRectangle) Then
                                                RedrawItems(Item.Index, Item.Index, False)
                                            End If
                                        End If
                                        ' The unsaved entry is dropped under the old key and
                                        ' re-added for the renamed item only when its props hold
                                        ' an image.
                                        If colUnsavedItems.Contains(OldF) Then
                                            colUnsavedItems.Remove(OldF)
                                            If Not pic.Img Is Nothing Then
                                                colUnsavedItems.Add(New clsCol.CheckedItem(Item, Nothing, Nothing))
                                            End If
                                        End If
                                        ' A checked entry keeps its record, and only its file name
                                        ' is changed to the new path.
                                        If ColChecked.Contains(OldF) Then
                                            checkedItem = ColChecked.Item(OldF)
                                            checkedItem.FileName = F
                                        End If
                                    Else
                                        colstrLVItemNotUpdate.Remove(OldF)
                                    End If
                                    Exit Do
                                Else
                                    Item = InsertLVItem(F, True, True, False, Nothing, Nothing, isFolder, isFile)
                                End If
                            Catch ex As Exception When ex.GetType() IsNot GetType(ApplicationException)
                                counter += 1
                                System.Threading.Thread.Sleep(500)
                                If counter <= 20 Then
                                    If counter > 16 Then
                                        If MessageBox.Show(String.Format(
                                                               ClsGlobal.GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbCrLf &
                                                                        "Zugriff wiederholen?", "general"), F), "Error reading file",
                                                           MessageBoxButtons.YesNo,
                                                           MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                            Continue Do
                                        End If
                                        HandleError(ex, "")
                                    Else
                                        Continue Do
                                    End If
                                Else
                                    HandleError(ex, "")
                                End If
                                Item = Nothing
                            End Try
                            Exit Do
                        Loop

                        ' A handled picture file skips the folder and removal logic below.
                        GoTo ExitSub
                    End If
                End If
            End If
            If DirectoryExists(F) Then
                If VirtualMode Then
                    If myCache.Contains(OldF) Then
                        Item = myCache.Item(OldF)
                    Else
                        Item = Nothing
                    End If
                Else
                    Item = Items(OldF)
                End If

                If Not Item Is Nothing Then
                    ' This is need so that we do not update same Item twice.
                    If Not colstrLVItemNotUpdate.Contains(OldF) Then
                        ' Folder items are reset to an empty size, a length of 0, number -1 and
                        ' image index 0. Their subitems are rebuilt as an empty size column
                        ' followed by the creation, last access and last write times.
                        clsGrafics.SetLVItemProps(Item, Nothing, New Size(0, 0), 0, F, -1, False, False)
                        Item.SubItems.Clear()
                        Item.Name = F
                        Item.Text = Path.GetFileName(F)
                        Item.ImageIndex = 0
                        fInfo = New IO.DirectoryInfo(F)
                        Item.SubItems.Add("")
                        Item.SubItems.Add(fInfo.CreationTime.ToString)
                        Item.SubItems.Add(fInfo.LastAccessTime.ToString())
                        Item.SubItems.Add(fInfo.LastWriteTime.ToString())
                        SetLVToolTipText(Item)
                    Else
                        colstrLVItemNotUpdate.Remove(OldF)
                    End If
                ElseIf _ShowSubfolders Then
                    Item = InsertLVItem(F, True, True, True, Nothing, Nothing, False, False)
                End If
            Else
                ' The empty branch lets a cached virtual item go on to removal. Otherwise, virtual
                ' mode, or an item missing from Items, leaves with Nothing.
                If VirtualMode AndAlso myCache.Contains(OldF) Then
                Else
                    If VirtualMode OrElse (Items(OldF) Is Nothing) Then
                        GoTo ExitSub
                    End If
                End If
                If Not colstrLVItemNotUpdate.Contains(OldF) Then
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

ExitSub:
            Return Item
        End If
    End Function

    ''' <summary>
    ''' Each subitem gives one "header: text" line, using " " when there are more subitems than
    ''' columns. The folder line from the item's key follows the first entry. For example, 3 columns
    ''' and 5 subitems give 4 entries, and the loop stops once counter reaches 4.
    ''' </summary>
    Public Sub SetLVToolTipText(ByVal LVItem As ListViewItem)
        gStatus = "ucPictureListview.SetLVToolTipText Start"
        Dim counter As Integer = 0
        Dim subItem As ListViewItem.ListViewSubItem
        LVItem.ToolTipText = ""

        For Each subItem In LVItem.SubItems
            LVItem.ToolTipText &= If(Columns.Count > counter, Columns(counter).Text, " ") & ": " & subItem.Text
            If counter = 0 Then LVItem.ToolTipText &= vbCrLf & ClsGlobal.GetLang("Folder", "Ordner: ", Me) & Path.GetDirectoryName(LVItem.Name)
            counter += 1
            If counter < LVItem.SubItems.Count Then LVItem.ToolTipText &= vbCrLf
            If counter > Columns.Count Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' OnScrollfinished
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub OnScrollFinished(Optional ByVal ReFresh As Boolean = False)
        gStatus = "ucPictureListview.OnScrollFinished Start"
        If Not ((_blnDontCallOnScrollFinished = False) AndAlso
           (VirtualMode = False) AndAlso
           Not _LoadPicsOnScroll AndAlso
           (Items.Count >= 1) AndAlso
           Not gShutdown AndAlso
           Not _BLNisSorting AndAlso
           (_blnDontGetPicturesOnScroll = False)) Then
            gStatus = "ucPictureListview.OnScrollFinished Exit"
            Exit Sub
        End If
        Try
            If (Me.Visible) AndAlso
                Not isLoading Then
                gStatus = "ucPictureListview.OnScrollFinished Enumerating Items"
                Dim itm As ListViewItem
                ' Every item is scanned, but only those whose bounds intersect the client area are
                ' drawn.
                For Each itm In Items
                    If gShutdown Then Exit Sub
                    If Not itm Is Nothing AndAlso itm.Index > -1 Then
                        Try
                            If ClientRectangle.IntersectsWith(itm.Bounds) Then
                                _Scroll = -1
                                gStatus = "ucPictureListview.OnScrollFinished Drawitem: " & itm.Name
                                DrawLVItem(itm, ReFresh)
                            End If
                        Catch ex As Exception
                            ' The first failing item is logged, and the scan stops so the
                            ' remaining visible items are not drawn this time.
                            Try
                                gLog.WriteException(ex)
                            Catch
                            End Try
                            Exit For
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            gLog.WriteException(ex, TraceEventType.Error, MakeErrText(ex, "", False))
        End Try
        gStatus = "ucPictureListview.OnScrollFinished Finished"
    End Sub

End Class
