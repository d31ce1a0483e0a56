' Gives list view items their thumbnail pictures and keeps items in step with files and folders on
' disk. DrawLVItem decides whether an item needs a picture. It then either hands the item to a
' pooled clsThreadGetPics worker, primed by GetImageFromFile or a folder image, or loads the
' picture on the calling thread through GetPicsForLVItem. UpdateUnsavedChecked then copies the
' item's image list entries into its unsaved or checked record. UpdateLVItem and UpdateLVItems
' move to the UI thread first, then rename, refresh, insert or remove items, reusing DrawLVItem
' and SetLVToolTipText. OnScrollFinished redraws every item inside the client area once scrolling
' stops, setting _Scroll to -1 before each draw so DrawLVItem acts.
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsCol
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsGrafics

''' <summary>  Part of ucPictureListview. Contains methods for drawing an listviewitem and
''' getting a thumb for the listviewitem, updating of listviewitems with given FileNames
''' showing tooltips and some methods concerning scrolling and checked items es well as
''' global variables
''' </summary>
Partial Public Class ucPictureListview

    Inherits ListView

    ''' <summary>
    ''' True only while the guarded part of DrawLVItem runs; the Finally block there resets it even
    ''' when an exception was handled.
    ''' </summary>
    Private _blnDrawing As Boolean

    ''' <summary>Draws an Item giving the the ListviewItem to draw</summary>
    ''' <param name="Item">The Listviewitem to draw</param>
    ''' <param name="Refresh">if true the picture will not be provided by the cache</param>
    ''' <param name="blnNoMultiTask">If true no separate threads will be started to get the thumbs</param>
    ''' <remarks>This will be called to draw the ListViewItem. So it will handle different Thumbs etc</remarks>
    Public Overridable Sub DrawLVItem(ByRef Item As ListViewItem, _
                                      Optional ByVal Refresh As Boolean = False, _
                                      Optional ByVal blnNoMultiTask As Boolean = False)

        gStatus = "ucPictureListview.DrawLVItem Start"
        Dim bln As Boolean
        Dim Th As clsThreadGetPics = Nothing
        ' An item must carry a non-empty Name, which serves as key and path, and a Tag holding
        ' LVItemProps; anything else is rejected before any state changes.
        If String.IsNullOrEmpty(Item.Name) OrElse Item.Tag Is Nothing Then Throw New ApplicationException("Invalid ListViewItem!")
        ' Pictures are loaded only when no scroll is pending (_Scroll = -1) or a refresh is
        ' forced; otherwise only the message pumping part below runs.
        If _Scroll = -1 OrElse Refresh Then
            Try
                _blnDrawing = True
                If _blnMultiThread Then
                    ' The worker pool is created on the first multithreaded draw.
                    If Threads Is Nothing Then
                        Threads = New Collection(Of clsThreadGetPics)()
                    End If
                End If
                ' When _blnESC is set, this call only clears the flag and loads nothing, so the
                ' following call draws normally again.
                If Not _blnESC Then
                    gStatus = "ucPictureListview.DrawLVItem If Item.ImageIndex = -1 OrElse Refresh Then"
                    ' ImageIndex -1 marks an item that has no picture yet; an item that already
                    ' has one is reloaded only on Refresh.
                    If Item.ImageIndex = -1 OrElse Refresh Then
                        Dim i As Integer
                        Dim LVItemProps As LVItemProps = CType(Item.Tag, LVItemProps)
                        Cursor = Cursors.WaitCursor
                        SetStatusLabel(GetLang("GetPicture", "Hole Thumb für ", "general") & Item.Name)
                        ' Worker threads are used only when multithreading is on, the caller
                        ' allows it and the control is not in VirtualMode; otherwise
                        ' GetPicsForLVItem loads the picture synchronously.
                        If Not blnNoMultiTask AndAlso _blnMultiThread AndAlso Not VirtualMode Then
                            gStatus = "ucPictureListview.DrawLVItem Multithread"

                            ' The first finished worker is reused: it is taken out of the pool,
                            ' marked unfinished and added back below. So with three workers of
                            ' which the second is finished, the second is reused and the count
                            ' stays three; a new worker is created only when none is finished.
                            For i = 0 To Threads.Count - 1
                                Th = Threads.Item(i)
                                If Th.Finished Then
                                    Threads.Remove(Th)
                                    Th.Finished = False
                                    bln = True
                                    Exit For
                                End If
                            Next
                            If Not bln Then
                                Th = New clsThreadGetPics()
                            End If
                            ' A reused worker still holds the previous item's values, so img and
                            ' blnDisposeImg are reset here along with the item, the size and the
                            ' raw settings.
                            With Th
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
                                .blnDisposeImg = False
                                .ShowRaw = clsGrafics.ShowRaw
                            End With
                            ' A picture already held in LVItemProps.Img is passed on as is, and a
                            ' white item background is turned pink; both file-based branches below
                            ' turn a pink background back to white.
                            If Not LVItemProps.Img Is Nothing Then
                                Th.img = LVItemProps.Img
                                If Item.BackColor = Color.White Then Item.BackColor = Color.Pink
                            Else
                                ' Without _blnFileMulti the starting image is made here on the UI
                                ' thread. An image file goes through GetImageFromFile. A folder
                                ' gets GetPictureFolderImage drawn on a new copy of bgImage,
                                ' flagged for disposal. A missing path gets the DELETE resource,
                                ' which stays unflagged. With _blnFileMulti, img is left Nothing.
                                If Not _blnFileMulti Then
                                    If IO.File.Exists(LVItemProps.Path) Then
                                        GetImageFromFile(LVItemProps.Path, Item, Th, Refresh)
                                    Else
                                        If IO.Directory.Exists(Item.Name) Then
                                            Th.img = GetPictureFolderImage(_ThumbSize, Item.Name, New Bitmap(bgImage), 4, _ThumbSize \ 20)
                                            Th.blnDisposeImg = True
                                        Else
                                            Th.img = My.Resources.DELETE
                                        End If
                                    End If
                                Else
                                    If Item.BackColor = Color.Pink Then Item.BackColor = Color.White
                                    Th.img = Nothing
                                End If
                            End If

                            ' The worker is added to the pool before Start, so it is listed while
                            ' it runs.
                            Threads.Add(Th)
                            gStatus = " Multithread clsThreadGetPics.Start Count = " & Threads.Count
                            Th.Start()
                        Else
                            GetPicsForLVItem(Item, Refresh)
                        End If
                    End If
                Else
                    _blnESC = False
                End If
                gStatus = "ucPictureListview.DrawLVItem SetImages to unsaved Items and checked Items " & Item.Name
                ' Runs on both the threaded and the synchronous path. The unsaved or checked
                ' record therefore gets whatever image index the item has now; while a worker is
                ' still running, that can be the earlier index.
                UpdateUnsavedChecked(Item)

            Catch ex As Exception
                ' Errors while drawing are passed to HandleError and not rethrown; the Finally
                ' block always restores the cursor and the drawing flag.
                HandleError(ex, "")
            Finally
                _blnDrawing = False
                Cursor = Cursors.Default
            End Try
        End If
        Try
            ' Pending messages are processed only for synchronous draws, when IsDrawing is at most
            ' 1, pictures are not loaded during scrolling, VirtualMode is off and _Application is
            ' set. This lets the UI repaint between draws made one after another.
            If clsGrafics.IsDrawing <= 1 Then
                If Not _blnMultiThread OrElse blnNoMultiTask Then
                    If Not _LoadPicsOnScroll AndAlso Not VirtualMode AndAlso Not _Application Is Nothing Then
                        DoEvents(0)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors here are only logged, and a failure of the logger itself is swallowed, so
            ' this part never throws out of DrawLVItem.
            Try
                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "ucPictureListview.DrawLVItem", False))
            Catch
            End Try
        End Try
        gStatus = "ucPictureListview.DrawLVItem Finished"
    End Sub

    ''' <summary>
    ''' Copies the item's current large and small image list pictures into its CheckedItem record.
    ''' Indices 0 and 1 are never copied; UpdateLVItem gives folders index 0. An unsaved record wins
    ''' over a checked one. It is left untouched while the Undo or Redo history holds it, so images
    ''' kept there are not overwritten.
    ''' </summary>
    Protected Sub UpdateUnsavedChecked(ByVal item As ListViewItem)

        If item.ImageIndex > 1 Then
            If _colUnsavedItems.Contains(item.Name) Then
                Dim unsavedCI As CheckedItem = _colUnsavedItems(item.Name)
                If Not ClsGlobal.Undo.ContainsCheckedItem(unsavedCI) AndAlso _
                        Not ClsGlobal.Redo.ContainsCheckedItem(unsavedCI) Then
                    ' Skips an index that lies beyond the large image list; the small list is read
                    ' at the same index.
                    If item.ImageIndex < ListViewLargeImageList.Images.Count Then
                        unsavedCI.largeImage = ListViewLargeImageList.Images.Item(item.ImageIndex)
                        unsavedCI.smallImage = ListViewSmallImageList.Images.Item(item.ImageIndex)
                    End If
                End If
            ElseIf _colChecked.Contains(item.Name) Then
                Dim checkedCI As CheckedItem = _colChecked(item.Name)
                If item.ImageIndex < ListViewLargeImageList.Images.Count Then
                    checkedCI.largeImage = ListViewLargeImageList.Images.Item(item.ImageIndex)
                    checkedCI.smallImage = ListViewSmallImageList.Images.Item(item.ImageIndex)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills clsThreadGetPics.img for a worker and, on the full-load paths, records size and file
    ''' length through SetLVItemProps. Extensions are matched as ".ext." inside a dot-delimited
    ''' list, so ".jp" fails because ".jp." is absent. The raw extension loads a raw thumb. Any
    ''' other extension gets the DELETE resource with no dispose flag.
    ''' </summary>
    Private Sub GetImageFromFile(ByVal Path As String, _
                                    ByRef Item As ListViewItem, _
                                    ByRef clsThreadGetPics As clsThreadGetPics, _
                                    ByVal ReFresh As Boolean)

        gStatus = "ucPictureListview.GetImageFromFile Start"
        Dim i As Integer
        Dim strTmpFile As String = ""

        If Not String.IsNullOrEmpty(IO.Path.GetExtension(Path)) AndAlso _
            ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(Path).ToLower & ".") <> -1 Then
            If Item.BackColor = Color.Pink Then
                Item.BackColor = Color.White
            End If
            ' Retries on IOException, such as a file still being written, waiting 500 ms after
            ' each failure. Without ReFresh the first failure throws. With ReFresh, failures 1 to
            ' 40 retry silently (about 20 seconds), 41 to 50 ask the user. A No answer, or the
            ' 51st failure, throws an ApplicationException wrapping the IOException.
            Do
                Try
                    gStatus = "ucPictureListview.GetImageFromFile Multithread LoadImages Try " & i
                    If Not _ThumbsFast Then
                        ' The file is copied into a MemoryStream and the image is built from that,
                        ' so the image does not depend on the FileStream, which the Using block
                        ' closes. FileShare.ReadWrite allows opening a file that another process
                        ' holds open for writing.
                        Using fs As New IO.FileStream(Path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                            Dim ms As New IO.MemoryStream()
                            fs.CopyTo(ms)
                            ms.Position = 0
                            clsThreadGetPics.img = Image.FromStream(ms, UseEmbeddedColorProfile)
                            clsThreadGetPics.blnDisposeImg = True
                            SetLVItemProps(Item, Nothing, clsThreadGetPics.img.Size, fs.Length, Nothing, -1, False, False)
                            fs.Close()
                        End Using
                    Else
                        ' GetThumbnailFast is used instead of decoding the whole file; this path
                        ' makes no SetLVItemProps call here.
                        clsThreadGetPics.img = GetThumbnailFast(_ThumbSize, Path, Item, False)
                        clsThreadGetPics.blnDisposeImg = True
                    End If
                Catch ex As IO.IOException
                    i += 1
                    Threading.Thread.Sleep(500)
                    If ReFresh AndAlso i <= 50 Then
                        If i > 40 Then
                            If MessageBox.Show( _
                                            String.Format( _
                                                GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbNewLine & "Zugriff wiederholen?", "general"), Path), _
                                            "Error reading file", MessageBoxButtons.YesNo, _
                                            MessageBoxIcon.Question) = DialogResult.Yes Then
                                Continue Do
                            End If
                        Else
                            Continue Do
                        End If
                    End If
                    Throw New ApplicationException("ucPictureListview.DrawLVItem open Bitmap Error!", ex)
                End Try
                ' Reached only after a successful load; retries jump back with Continue Do and
                ' failures leave by Throw.
                Exit Do
            Loop
        ElseIf IO.Path.GetExtension(Path).ToLower = _RawExtension Then
            ' Same retry rules as the image loop above: 500 ms waits, 40 silent tries and 10 asked
            ' ones, and only when ReFresh is set.
            Do
                Try
                    clsThreadGetPics.img = GetImageRawThumb(Path, strTmpFile)
                    clsThreadGetPics.blnDisposeImg = True
                    SetLVItemProps(Item, Nothing, clsThreadGetPics.img.Size, FileLen(Path), Nothing, -1, False, False)
                Catch ex As IO.IOException
                    i += 1
                    Threading.Thread.Sleep(500)
                    If ReFresh AndAlso i <= 50 Then
                        If i > 40 Then
                            If MessageBox.Show(String.Format(GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbNewLine & "Zugriff wiederholen?", "general"), Path), "Error reading file", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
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
            ' A temporary file name left in strTmpFile by GetImageRawThumb is kept in _tmpImages.
            If strTmpFile <> "" Then
                _tmpImages.Add(strTmpFile)
            End If
        Else
            clsThreadGetPics.img = My.Resources.DELETE
        End If
    End Sub

    ''' <summary>
    ''' Raised only when OwnerDraw is set; both handlers hand the painting back to the system.
    ''' </summary>
    Private Sub listViewDrawSubItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs) Handles Me.DrawSubItem
        ' Draws the current line of subitem text in the default color and font. 
        e.DrawDefault = True
    End Sub

    Private Sub listViewDrawColumnHeader(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewColumnHeaderEventArgs) Handles Me.DrawColumnHeader
        ' Draws the current column header item in the default color and font. 
        e.DrawDefault = True
    End Sub

    ''' <summary>
    ''' Re-targets every item to folder F. Each item's file name is combined with F and passed to
    ''' UpdateLVItem as a file: F = "D:\New" and item path "C:\Pics\a.jpg" give "D:\New\a.jpg" with
    ''' old key "C:\Pics\a.jpg". When RegExBak matches F, OldF is passed empty, so the new path
    ''' itself is the lookup key.
    ''' </summary>
    Public Overloads Sub UpdateLVItems(ByVal F As String)

        gStatus = "ucPictureListview.UpdateLVItems Start"

        If gShutdown Then Exit Sub
        If String.IsNullOrEmpty(F) Then Throw New ApplicationException("ucPictureListview.UpdateLVItem: FileName is empty!")

        ' From another thread the call is re-posted synchronously to the UI thread through a
        ' SetTextCallback delegate.
        If InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf UpdateLVItems)
            Invoke(d, New Object() {F})
        Else
            Dim LVItem As ListViewItem
            Dim LVItemProps As LVItemProps

            For Each LVItem In Items
                LVItemProps = CType(LVItem.Tag, LVItemProps)
                If Not RegExBak.IsMatch(F) Then
                    UpdateLVItem(IO.Path.Combine(F, IO.Path.GetFileName(LVItemProps.Path)), LVItemProps.Path, False, True)
                Else
                    UpdateLVItem(IO.Path.Combine(F, IO.Path.GetFileName(LVItemProps.Path)), "", False, True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Brings the item keyed by OldF (F by default) in line with what now exists at F, and returns
    ''' it or Nothing. Picture files of non-zero length are refreshed in place or inserted. Folders
    ''' are refreshed, or inserted when _ShowSubfolders is set. Anything else removes the old item.
    ''' A key listed in colstrLVItemNotUpdate is skipped once and then dropped from that list.
    ''' </summary>
    Public Overloads Function UpdateLVItem(ByVal F As String, Optional ByVal OldF As String = "", _
                                            Optional ByVal isFolder As Boolean = False, _
                                            Optional ByVal isFile As Boolean = False) As ListViewItem

        gStatus = "ucPictureListview.UpdateLVItem Start"

        ' The raw extension is listed only when _ShowRaw is set; the trailing dot lets each entry
        ' be matched as ".ext.".
        Dim Types As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(_ShowRaw, _RawExtension, "") & "."
        Dim FI As IO.DirectoryInfo
        Dim LVItem As ListViewItem = Nothing
        Dim TargetPath As String
        Dim Extension As String
        Dim FileTitle As String

        If gShutdown Then Exit Function
        If String.IsNullOrEmpty(F) Then Throw New ApplicationException("ucPictureListview.UpdateLVItem: FileName is empty!")
        If OldF = "" Then OldF = F
        ' A call from another thread is re-run on the UI thread, and its ListViewItem is returned
        ' to the caller.
        If InvokeRequired Then
            Dim d As New Func(Of String, String, Boolean, Boolean, ListViewItem)(AddressOf UpdateLVItem)
            Return CType(Invoke(d, New Object() {F, OldF, isFolder, isFile}), ListViewItem)
        Else
            TargetPath = ""
            gStatus = "ucPictureListview.UpdateLVItem CheckLink"
            ' For a shortcut, a TargetPath filled by ShellLink.IsShellLink supplies the extension,
            ' the length and the stored path, while the item's Name and Text stay those of the
            ' link.
            If F.ToLower.IndexOf(".lnk") <> -1 Then ShellLink.IsShellLink(F, TargetPath)
            Extension = If(String.IsNullOrEmpty(TargetPath), IO.Path.GetExtension(F).ToLower(), IO.Path.GetExtension(TargetPath).ToLower)
            SetStatusLabel(GetLang("Update", "Update Datei ", "general") & F)
            FileTitle = IO.Path.GetFileName(F)
            If Extension <> "" AndAlso IO.File.Exists(F) Then

                ' Unknown extensions go straight to the folder and removal handling at
                ' LVItemExists.
                If Not _ShowRaw OrElse Extension <> _RawExtension Then
                    If Types.IndexOf(Extension & ".") = -1 Then GoTo LVItemExists
                End If

                ' Zero-length files fall through to LVItemExists like unknown ones; since they are
                ' no folder, their old item is removed there.
                If My.Computer.FileSystem.GetFileInfo(If(TargetPath <> "", TargetPath, F)).Length > 0 Then
                    Dim i As Integer
                    Do
                        Try
                            ' In VirtualMode the item is looked up in myCache, otherwise in Items
                            ' by key.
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
                                    Dim LVItemProps As LVItemProps = CType(LVItem.Tag, LVItemProps)

                                    ' Image, size and number are kept; only the length and the
                                    ' stored path change to the file or shortcut target.
                                    If TargetPath = "" Then
                                        SetLVItemProps(LVItem, LVItemProps.Img, LVItemProps.Size,
                                                       FileLen(F), F, LVItemProps.Number, False, False)
                                    Else
                                        SetLVItemProps(LVItem, LVItemProps.Img, LVItemProps.Size,
                                                       FileLen(TargetPath), TargetPath, LVItemProps.Number, False, False)
                                    End If


                                    ' Subitems are rebuilt by AddLVSubItems after the rename. Only
                                    ' items with a picture index above 1 are redrawn, forced past
                                    ' any pending scroll.
                                    LVItem.SubItems.Clear()
                                    LVItem.Name = F
                                    LVItem.Text = FileTitle
                                    If LVItem.ImageIndex > 1 Then
                                        DrawLVItem(LVItem, True, False)
                                    End If
                                    AddLVSubItems(LVItem, Nothing)
                                    SetLVToolTipText(LVItem)
                                    ' In VirtualMode a visible item is repainted explicitly.
                                    If VirtualMode Then
                                        If LVItem.Bounds.IntersectsWith(ClientRectangle) Then
                                            RedrawItems(LVItem.Index, LVItem.Index, False)
                                        End If
                                    End If
                                    ' An unsaved record under OldF is dropped and, if the item
                                    ' holds an in-memory image, re-created from the renamed item.
                                    ' A checked record keeps its object and only gets the new
                                    ' FileName.
                                    If colUnsavedItems.Contains(OldF) Then
                                        colUnsavedItems.Remove(OldF)
                                        If LVItemProps.Img IsNot Nothing Then
                                            colUnsavedItems.Add(New CheckedItem(LVItem, Nothing, Nothing))
                                        End If
                                    End If
                                    If ColChecked.Contains(OldF) Then
                                        Dim CI As CheckedItem = ColChecked(OldF)
                                        CI.FileName = F
                                    End If
                                Else
                                    colstrLVItemNotUpdate.Remove(OldF)
                                End If
                            Else
                                ' A path not yet in the list is inserted as a new item.
                                LVItem = InsertLVItem(F, True, True, False, Nothing, Nothing, isFolder, isFile)
                            End If
                        Catch ex As Exception When ex.GetType() IsNot GetType(ApplicationException)
                            i += 1
                            Threading.Thread.Sleep(500)
                            If i <= 20 Then
                                If i > 16 Then
                                    If MessageBox.Show(String.Format(GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbNewLine & "Zugriff wiederholen?", "general"), F), "Error reading file", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                        Continue Do
                                    Else
                                        HandleError(ex, "")
                                    End If
                                Else
                                    Continue Do
                                End If
                            Else
                                HandleError(ex, "")
                            End If
                            LVItem = Nothing
                        End Try
                        Exit Do
                    Loop
                    ' After the file branch the folder and removal part is always skipped.
                    GoTo ExitSub
                End If
            End If
LVItemExists:
            ' A folder item is reset: no image, zero size, ImageIndex 0, an empty size column,
            ' then creation, last access and last write times.
            If DirectoryExists(F) Then
                If VirtualMode Then
                    If myCache.Contains(OldF) Then
                        LVItem = myCache(OldF)
                    Else
                        LVItem = Nothing
                    End If
                Else
                    LVItem = Items(OldF)
                End If
                If Not LVItem Is Nothing Then
                    If Not colstrLVItemNotUpdate.Contains(OldF) Then
                        SetLVItemProps(LVItem, Nothing, New Size(0, 0), 0, F, -1, False, False)
                        LVItem.SubItems.Clear()
                        LVItem.Name = F
                        LVItem.Text = IO.Path.GetFileName(F)
                        LVItem.ImageIndex = 0
                        FI = New IO.DirectoryInfo(F)
                        LVItem.SubItems.Add("")
                        LVItem.SubItems.Add(FI.CreationTime.ToString())
                        LVItem.SubItems.Add(FI.LastAccessTime.ToString())
                        LVItem.SubItems.Add(FI.LastWriteTime.ToString())
                        SetLVToolTipText(LVItem)
                    Else
                        colstrLVItemNotUpdate.Remove(OldF)
                    End If
                ElseIf _ShowSubfolders Then
                    LVItem = InsertLVItem(F, True, True, True, Nothing, Nothing, False, False)
                End If
            Else
                ' And binds before Or here, so the test is (VirtualMode and cached) or (not
                ' VirtualMode and present in Items). For a path that is no folder and no item
                ' returned by the file branch above, an item still keyed by OldF is removed
                ' here. Its unsaved, checked and selected entries go with it, unless OldF is
                ' listed in colstrLVItemNotUpdate.
                If LVItem Is Nothing AndAlso (VirtualMode AndAlso myCache.Contains(OldF) OrElse Not VirtualMode AndAlso Items.Item(OldF) IsNot Nothing) Then
                    If Not colstrLVItemNotUpdate.Contains(OldF) Then
                        RemoveByKey(OldF)
                        If _colUnsavedItems.Contains(OldF) Then _colUnsavedItems.Remove(OldF)
                        If _colChecked.Contains(OldF) Then _colChecked.Remove(OldF)
                        If _colSelected.Contains(OldF) Then _colSelected.Remove(OldF)
                    End If
                End If
            End If
        End If
ExitSub:
        Return LVItem
    End Function

    ''' <summary>
    ''' Builds the tooltip from "header: text" lines, one per subitem, with the folder of the item's
    ''' Name after the first line. Subitems beyond the columns get " " as header, and at most one
    ''' such line is written. With 2 columns and 4 subitems, subitems 0, 1 and 2 are written, then
    ''' the loop exits.
    ''' </summary>
    Public Sub SetLVToolTipText(ByVal LVItem As ListViewItem)

        gStatus = "ucPictureListview.SetLVToolTipText Start"
        Dim idx As Integer = 0
        Dim LVSubItem As ListViewItem.ListViewSubItem

        LVItem.ToolTipText = ""
        For Each LVSubItem In LVItem.SubItems
            LVItem.ToolTipText &= If(Columns.Count > idx, Columns(idx).Text, " ") & _
                                ": " & LVSubItem.Text
            If idx = 0 Then
                LVItem.ToolTipText &= vbNewLine & _
                                        GetLang("Folder", "Ordner: ", Me) & _
                                        IO.Path.GetDirectoryName(LVItem.Name)
            End If
            idx += 1
            If idx < LVItem.SubItems.Count Then LVItem.ToolTipText &= vbNewLine
            If idx > Columns.Count Then Exit Sub
        Next
    End Sub

    '''<summary>Will redraw all visible items on the screen when scrolling is finished
    ''' </summary>
    Public Overridable Overloads Sub OnScrollFinished(Optional ByVal ReFresh As Boolean = False)

        Dim LVItem As ListViewItem

        gStatus = "ucPictureListview.OnScrollFinished Start"
        ' Nothing is redrawn while suppressed by flags, in VirtualMode, when pictures load during
        ' scrolling, on an empty list, at shutdown or while sorting.
        If _blnDontCallOnScrollFinished OrElse VirtualMode OrElse _LoadPicsOnScroll OrElse _
                (Items.Count < 1) OrElse gShutdown OrElse _BLNisSorting OrElse _blnDontGetPicturesOnScroll Then
            gStatus = "ucPictureListview.OnScrollFinished Exit"
            Exit Sub
        End If
        Try
            If Visible AndAlso Not isLoading Then
                gStatus = "ucPictureListview.OnScrollFinished Enumerating Items"
                For Each LVItem In Items
                    If gShutdown Then Exit Sub
                    If Not LVItem Is Nothing AndAlso LVItem.Index > -1 Then
                        Try
                            ' Only items whose bounds meet the client area are drawn; _Scroll is
                            ' reset before each one so DrawLVItem does not skip it.
                            If ClientRectangle.IntersectsWith(LVItem.Bounds) Then
                                _Scroll = -1
                                gStatus = "ucPictureListview.OnScrollFinished Drawitem: " & LVItem.Name
                                DrawLVItem(LVItem, ReFresh, False)
                            End If
                        Catch ex As Exception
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
