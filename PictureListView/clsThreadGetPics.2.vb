' Builds thumbnails for one ListView item on a thread-pool thread and hands them to the owning
' ucPictureListview's large and small image lists. The caller sets the public fields, then calls
' Start. Start raises the clsGrafics drawing counter and queues GetPicsForLVItem. The worker picks
' one source: a raw-converter thumbnail, a decoded picture file, a caller-supplied image, or a
' folder mosaic of random pictures. Its Finally block lowers the counter and sets Finished.
' ListView and image-list changes go through helpers that marshal onto the UI thread with Invoke,
' since the work runs off that thread. Thumbnails are square, aspect-fit and centred, and failures
' become the DELETE resource image.
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal


''' <summary>
''' One instance serves one ListView item per Start call. The worker reads the public fields without
''' any locking, so they must be set before Start and left alone until Finished is True.
''' </summary>
Friend Class clsThreadGetPics
    Private Const ClassName As String = "clsThreadGetPics"

    ''' <summary>
    ''' Target item. Its Tag must hold an LVItemProps for the worker's cast to succeed. Its Name is
    ''' read as the full path by AddLVSubItems and by the tooltip's folder line.
    ''' </summary>
    Public LVItem As ListViewItem
    ''' <summary>
    ''' Owner whose image lists and columns are updated; SetImages also uses it as the Invoke
    ''' target.
    ''' </summary>
    Public Parent As ucPictureListview
    ''' <summary>
    ''' Image supplied by the caller. When set, the file is not read and this image is scaled
    ''' instead. With blnDisposeImg it is disposed and cleared when the worker ends.
    ''' </summary>
    Public img As Image
    Public RawCommand As String
    Public RawFastCommand As String
    Public RawProgram As String
    ''' <summary>
    ''' Compared with the lower-cased extension including its dot, so it only matches in that form.
    ''' It is also appended to the folder-mosaic extension list when ShowRaw is on.
    ''' </summary>
    Public RawExt As String
    Public ShowRaw As Boolean
    Public SaveRawThumbs As Boolean
    ''' <summary>
    ''' Edge in pixels of the square large thumbnail; the small thumbnail is 32 in every
    ''' GetLargeSmallImage variant. The folder mosaic uses a twentieth of it as its border.
    ''' </summary>
    Public _Thumbsize As Integer
    ''' <summary>
    ''' Selects GetThumbnailImage-based scaling instead of the full DrawImage resample.
    ''' </summary>
    Public ThumbsFast As Boolean
    ''' <summary>
    ''' Forces a reload even when the item already has an image index. It is also the only case in
    ''' which file-access failures are retried.
    ''' </summary>
    Public Refresh As Boolean
    Public blnDisposeImg As Boolean

    ''' <summary>
    ''' Finished is cleared before queuing, so a caller polling it cannot see True left over from an
    ''' earlier run. INCIsDrawing here is balanced by DECIsDrawing in the worker's Finally, which
    ''' also runs when the worker throws.
    ''' </summary>
    Public Sub Start()
        Finished = False
        clsGrafics.INCIsDrawing()
        gStatus = "clsThreadGetPics.Start QueueUserWorkItem"
        ThreadPool.QueueUserWorkItem(AddressOf GetPicsForLVItem)
    End Sub

    Private _Finished As Boolean
    Public Property Finished() As Boolean
        Get
            Return _Finished
        End Get
        Set(ByVal value As Boolean)
            _Finished = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on a pool thread and ignores stateInfo. The Do...Loop is only a retry block: every
    ''' finishing path leaves with Exit Do, and only the file-in-use catch loops back with Continue
    ''' Do.
    ''' </summary>
    Public Sub GetPicsForLVItem(ByVal stateInfo As Object)
        gStatus = "clsThreadGetPics.GetPicsForLVItem Start"
        Dim tmpPath As String = ""
        _Finished = False
        Dim i As Integer

        Try
            ' Items that already have an image are skipped unless Refresh is set. If Tag does not
            ' hold an LVItemProps, the cast fails into the outer handler.
            If LVItem.ImageIndex = -1 OrElse Refresh Then
                Dim Photo As LVItemProps = CType(LVItem.Tag, LVItemProps)
                Dim F As String = Photo.Path

                Do
                    Try
                        If Me.img Is Nothing Then
                            gStatus = "clsThreadGetPics.GetPicsForLVItem Load Images"

                            ' Goes to directory handling unless the props mark the path as a plain
                            ' file (isFile and not isFolder) or a file with that path exists on
                            ' disk.
                            If Not (Not Photo.isFolder AndAlso Photo.isFile) AndAlso Not File.Exists(F) Then
                                GoTo isDirOrNothing
                            End If
                            gStatus = "clsThreadGetPics.GetPicsForLVItem Load Images File: " & F

                            Dim Ext As String = System.IO.Path.GetExtension(F).ToLower()
                            ' The raw converter reports a temporary file through tmpPath, which is
                            ' deleted afterwards. An IOException while deleting is shown in a
                            ' message box and not rethrown.
                            If Ext = RawExt AndAlso ShowRaw AndAlso Not String.IsNullOrEmpty(RawProgram) Then
                                Using img As Image = GetImageRawThumb(F, tmpPath)
                                    If img IsNot Nothing Then
                                        GetLargeSmallImage(img, F)
                                    End If
                                End Using
                                If tmpPath = "" Then
                                    Exit Do
                                End If
                                Try
                                    File.Delete(tmpPath)
                                Catch ex1 As System.IO.IOException
                                    MsgBox(ex1.Message)
                                End Try
                                Exit Do
                            ElseIf Not String.IsNullOrEmpty(Ext) AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(Ext & ".") <> -1 Then
                                ' Pink marks items whose props hold a cached image (see
                                ' SetLVItemProps). A pink item that reaches this branch without
                                ' one is reset to white.
                                If Photo.Img Is Nothing Then
                                    If LVItem.BackColor = Color.Pink Then LVItem.BackColor = Color.White
                                    If Not ThumbsFast Then
                                        RaiseCloseAllOpenFiles(LVItem, F)
                                        ' FileShare.ReadWrite lets the file be read while another
                                        ' process has it open for writing. The stream stays open
                                        ' until the thumbnail is drawn, because GDI+ reads the
                                        ' image from it lazily.
                                        Using fs As New IO.FileStream(F, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                                            Try
                                                Using img As Image = Image.FromStream(fs, clsGrafics.UseEmbeddedColorProfile)
                                                    ' Records the original pixel size and byte length
                                                    ' before scaling. Passing Nothing as the image
                                                    ' leaves no image cached in the props.
                                                    SetLVItemProps(LVItem, Nothing, img.Size, fs.Length)
                                                    GetLargeSmallImage(img, F)
                                                End Using
                                            Catch ex As ExternalException When ex.ErrorCode = -2147467259
                                                Me.img = My.Resources.DELETE
                                                SetLVItemProps(LVItem, Nothing, Me.img.Size, fs.Length)
                                                Me.GetLargeSmallImage(Me.img, F)
                                            Catch ex As ArgumentException
                                                Me.img = My.Resources.DELETE
                                                SetLVItemProps(LVItem, Nothing, Me.img.Size, fs.Length)
                                                Me.GetLargeSmallImage(Me.img, F)
                                            Catch ex As Exception
                                                ' Any other decoding failure is rethrown to the
                                                ' file-in-use retry handler below.
                                                Throw ex
                                            Finally
                                                fs.Close()
                                            End Try
                                        End Using
                                    Else
                                        GetLargeSmallImageFast(LVItem, F)
                                    End If
                                Else
                                    ' Reuses the image already cached in the props instead of
                                    ' decoding the file again.
                                    Me.img = CType(LVItem.Tag, LVItemProps).Img
                                    If Not ThumbsFast Then
                                        GetLargeSmallImage(Me.img, F)
                                    Else
                                        GetLargeSmallImageFast(Me.img, F)
                                    End If
                                End If
                                Exit Do
                            End If
                            ' A file whose extension is neither the raw extension nor a listed
                            ' picture type gets no thumbnail and keeps its current image index.
                            Exit Do
isDirOrNothing:
                            ' Folder mosaic with up to four tiles and a border of _Thumbsize \ 20,
                            ' e.g. 5 px for a 100 px thumbnail. A folder without pictures returns
                            ' Nothing, so no image is added. A path that is neither a file nor a
                            ' folder gets the placeholder.
                            If Photo.isFolder OrElse Directory.Exists(F) Then
                                gStatus = "clsThreadGetPics.GetPicsForLVItem Load Images Directory: " & F
                                Dim cBack As Image = clsGrafics.bgImage
                                Using img As Image = GetPictureFolderImage(_Thumbsize, F, cBack, 4, _Thumbsize \ 20)
                                    If img IsNot Nothing Then
                                        Me.GetLargeSmallImage(img, F)
                                    End If
                                End Using
                            Else
                                Me.img = My.Resources.DELETE
                                Me.GetLargeSmallImage(Me.img, F)
                            End If
                            Exit Do
                        Else
                            If Not ThumbsFast Then
                                Me.GetLargeSmallImage(Me.img, F)
                            Else
                                Me.GetLargeSmallImageFast(Me.img, F)
                            End If
                            Exit Do
                        End If
                    Catch e As ArgumentException
                        Me.img = My.Resources.DELETE
                        Me.GetLargeSmallImage(Me.img, F)
                    Catch ex As Exception When Not ex.GetType Is GetType(ApplicationException)    'when File In use
                        i += 1
                        Thread.Sleep(500)
                        If i <= 50 AndAlso Me.Refresh Then
                            If i > 40 AndAlso MessageBox.Show(String.Format(GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbNewLine & "Zugriff wiederholen?", "general"), F), "Error reading file!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                                Continue Do
                            ElseIf i <= 40 Then
                                Continue Do
                            End If
                        End If

                        ' Giving up resets the image index to -1, so the item again counts as
                        ' having no image on the next run.
                        clsErrorHandling.HandleError(ex, "ucPictureListview.GetPicsForLVItem")
                        SetLVItemImageIndex(LVItem, -1)

                    End Try
                    Exit Do
                Loop
            End If

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "clsThreadGetPics.GetPicsForLVItem")
        Finally

            ' Only a caller-supplied image is disposed here, and only when blnDisposeImg is set.
            ' The counter and Finished below are updated on every path.
            If blnDisposeImg AndAlso Me.img IsNot Nothing Then
                Me.img.Dispose()
                Me.img = Nothing
            End If
            clsGrafics.DECIsDrawing()
            _Finished = True
        End Try
        gStatus = "clsThreadGetPics.GetPicsForLVItem Finished"
    End Sub

    ''' <summary>
    ''' The small thumbnail is scaled from the large one, not from the source. For example,
    ''' 4000x3000 with _Thumbsize 128 gives 128x128 and then 32x32. Both are stored under the file
    ''' path key.
    ''' </summary>
    Private Sub GetLargeSmallImage(ByRef img As Image, ByVal F As String)
        Dim imgLarge, imgSmall As Image
        imgLarge = GetThumb(_Thumbsize, img)
        imgSmall = GetThumb(32, imgLarge)
        SetImages(imgLarge, imgSmall, F)
    End Sub

    ''' <summary>
    ''' Same pair of sizes, built with the fast scaler. Because img is ByRef, a copy that
    ''' GetThumbFastFromImg assigns back reaches the caller's variable.
    ''' </summary>
    Private Sub GetLargeSmallImageFast(ByRef img As Image, ByVal F As String)
        Dim imgLarge, imgSmall As Image
        imgLarge = GetThumbFastFromImg(_Thumbsize, img)
        imgSmall = GetThumbFastFromImg(32, imgLarge)
        SetImages(imgLarge, imgSmall, F)
    End Sub

    ''' <summary>
    ''' Overload that reads the file itself. Through GetThumbnailFast it also writes the original
    ''' size and byte length into the item's props.
    ''' </summary>
    Private Sub GetLargeSmallImageFast(ByRef LVItem As System.Windows.Forms.ListViewItem, ByVal F As String)
        Dim imgLarge, imgSmall As Image
        imgLarge = GetThumbnailFast(_Thumbsize, F, LVItem)
        imgSmall = GetThumbFastFromImg(32, imgLarge)
        SetImages(imgLarge, imgSmall, F)
    End Sub

    Delegate Sub SetLVItemPropsCallBack(ByRef LVitem As ListViewItem, ByRef pImg As Image, ByRef Size As Size, ByVal length As Long, ByVal FileName As String, ByVal Number As Integer)
    ''' <summary>
    ''' When called off the UI thread, re-invokes itself synchronously on the ListView's thread with
    ''' the same arguments. An empty Tag gets a new LVItemProps.
    ''' </summary>
    Public Sub SetLVItemProps(ByRef LVitem As ListViewItem, ByRef pImg As Image, ByRef Size As Size, ByVal length As Long, Optional ByVal FileName As String = Nothing, Optional ByVal Number As Integer = -1)
        gStatus = "clsThreadGetPics.SetLVItemProps Start"
        If LVitem IsNot Nothing Then
            If LVitem.ListView IsNot Nothing AndAlso LVitem.ListView.InvokeRequired Then
                Dim d As New SetLVItemPropsCallBack(AddressOf SetLVItemProps)
                LVitem.ListView.Invoke(d, LVitem, pImg, Size, length, FileName, Number)
            Else
                Dim props As LVItemProps
                If LVitem.Tag IsNot Nothing Then
                    props = CType(LVitem.Tag, LVItemProps)
                Else
                    props = New LVItemProps
                    LVitem.Tag = props
                End If

                props.Img = pImg
                If pImg IsNot Nothing Then
                    ' Only White and Pink are toggled, so any other back colour set on the item is
                    ' left alone.
                    If LVitem.BackColor = Color.White Then LVitem.BackColor = Color.Pink
                Else
                    If LVitem.BackColor = Color.Pink Then LVitem.BackColor = Color.White
                End If

                ' A length of zero or less leaves the size column and props.Length unchanged.
                ' Examples: 2048 bytes gives "2.0000KB", exactly 1,048,576 gives "1,024.0000KB",
                ' and 3,145,728 gives "3.0000MB".
                If length > 0 Then
                    ' Subitem 1 is the size column in the order AddLVSubItems creates; its Tag
                    ' keeps the raw byte count.
                    If LVitem.SubItems.Count > 1 Then
                        Dim lvsi As ListViewItem.ListViewSubItem = LVitem.SubItems(1)
                        Dim txt As String
                        If length <= 1048576 Then
                            txt = (length / 1024).ToString("#,###.0000\K\B")
                        Else
                            Dim l As Double = length / 1048576
                            txt = l.ToString("#,###.0000\M\B")
                        End If
                        lvsi.Text = txt
                        LVitem.SubItems(1).Tag = length
                    End If
                    props.Length = length
                End If
                ' Nothing and Size(0,0) are the same value for this structure. An empty size
                ' therefore falls back to pImg's size when there is one. Subitem 5 is the
                ' dimensions column.
                Select Case Size
                    Case Nothing, New System.Drawing.Size(0, 0)
                        If pImg IsNot Nothing Then
                            props.Size = pImg.Size
                            If LVitem.SubItems.Count > 5 Then
                                LVitem.SubItems(5).Text = props.Size.Width & "X" & props.Size.Height
                                LVitem.SubItems(5).Tag = props.Size
                            End If
                        End If
                    Case Else
                        props.Size = Size
                        If LVitem.SubItems.Count > 5 Then
                            LVitem.SubItems(5).Text = Size.Width & "X" & Size.Height
                            LVitem.SubItems(5).Tag = Size
                        End If
                End Select
                ' The tooltip is rebuilt from the subitems just changed.
                SetLVToolTipText(LVitem)
                ' FileName and Number overwrite the props only when given; the defaults Nothing
                ' and -1 mean leave as is.
                If FileName IsNot Nothing Then
                    props.Path = FileName
                End If
                If Number >= 0 Then props.Number = Number
            End If
        End If
    End Sub

    Delegate Sub SetLVItemImageIndexCallBack(ByRef LVitem As ListViewItem, ByVal ImageIndex As Integer)
    ''' <summary>
    ''' Same marshaling pattern as SetLVItemProps: it re-invokes itself on the ListView's thread
    ''' when required.
    ''' </summary>
    Public Sub SetLVItemImageIndex(ByRef LVitem As ListViewItem, ByVal pImageIndex As Integer)
        gStatus = "clsThreadGetPics.SetLVItemImageIndex Start"
        If LVitem IsNot Nothing Then
            If LVitem.ListView IsNot Nothing AndAlso LVitem.ListView.InvokeRequired Then
                Dim d As New SetLVItemImageIndexCallBack(AddressOf SetLVItemImageIndex)
                LVitem.ListView.Invoke(d, LVitem, pImageIndex)
            Else
                LVitem.ImageIndex = pImageIndex
            End If
        End If
    End Sub

    Delegate Sub LVItemCallBack(ByRef LVItem As System.Windows.Forms.ListViewItem)
    ''' <summary>
    ''' Fills subitems in a fixed order: 1 size, 2 last write, 3 creation, 4 last access, 5
    ''' dimensions, the indexes SetLVItemProps relies on. An item that already has more than one
    ''' subitem is left unchanged, so a repeat call adds nothing.
    ''' </summary>
    Private Sub AddLVSubItems(ByRef LVItem As System.Windows.Forms.ListViewItem)
        Dim F As String = LVItem.Name
        Dim Filesize As Long

        Dim FI As FileInfo = Nothing
        Dim di As DirectoryInfo = Nothing
        Dim lvsi As ListViewItem.ListViewSubItem
        Dim Photo As LVItemProps = CType(LVItem.Tag, LVItemProps)
        If LVItem.SubItems.Count > 1 Then Exit Sub
        If LVItem.ListView IsNot Nothing AndAlso LVItem.ListView.InvokeRequired Then
            Dim d As New LVItemCallBack(AddressOf AddLVSubItems)
            LVItem.ListView.Invoke(d, LVItem)
            Exit Sub
        End If

        If Not String.IsNullOrEmpty(F) Then
            If DirectoryExists(F) Then
                di = New DirectoryInfo(F)
                Filesize = 0
            ElseIf System.IO.File.Exists(F) Then
                FI = New FileInfo(F)
                ' The size in the props wins when it is known, otherwise the file's length is
                ' used. Folders show 0, and paths that no longer exist fall back to the props'
                ' length.
                Filesize = If(Photo.Length > 0, Photo.Length, FI.Length)
            Else
                Filesize = Photo.Length
            End If
            If (Filesize > 1048576) Then
                lvsi = LVItem.SubItems.Add((Filesize / 1048576).ToString("#,###.0000\M\B"))
            Else
                lvsi = LVItem.SubItems.Add((Filesize / 1024).ToString("#,###.0000\K\B"))
            End If
            lvsi.Tag = Filesize
            If FI IsNot Nothing Then
                lvsi = LVItem.SubItems.Add(FI.LastWriteTime.ToString)
                lvsi.Tag = FI.LastWriteTime
                ' Widens the Parent's creation-date range; Nothing (the default date) counts as
                ' not yet set.
                If Parent.MinCreateDate = Nothing OrElse FI.CreationTime < Parent.MinCreateDate Then Parent.MinCreateDate = FI.CreationTime
                If Parent.MaxCreateDate = Nothing OrElse FI.CreationTime > Parent.MaxCreateDate Then Parent.MaxCreateDate = FI.CreationTime
                lvsi = LVItem.SubItems.Add(FI.CreationTime.ToString)
                lvsi.Tag = FI.CreationTime
                lvsi = LVItem.SubItems.Add(FI.LastAccessTime.ToString)
                lvsi.Tag = FI.LastAccessTime
            ElseIf di IsNot Nothing Then
                lvsi = LVItem.SubItems.Add(di.LastWriteTime.ToString)
                lvsi.Tag = di.LastWriteTime
                lvsi = LVItem.SubItems.Add(di.CreationTime.ToString)
                lvsi.Tag = di.CreationTime
                lvsi = LVItem.SubItems.Add(di.LastAccessTime.ToString)
                lvsi.Tag = di.LastAccessTime
            Else
                ' For paths that are neither a file nor a folder, three blank date columns with
                ' Tag 0 keep the dimensions column at index 5.
                lvsi = LVItem.SubItems.Add("")
                lvsi.Tag = 0
                lvsi = LVItem.SubItems.Add("")
                lvsi.Tag = 0
                lvsi = LVItem.SubItems.Add("")
                lvsi.Tag = 0

            End If

            lvsi = LVItem.SubItems.Add(Photo.Size.Width & "X" & Photo.Size.Height)
            lvsi.Tag = Photo.Size
        End If
    End Sub

    ''' <summary>
    ''' Builds one "Header: text" line per subitem and inserts a folder line after the first, taken
    ''' from the directory part of the item's Name. Subitems past the column count get a blank
    ''' header, and the loop stops after at most Columns.Count + 1 lines.
    ''' </summary>
    Private Sub SetLVToolTipText(ByRef LVItem As ListViewItem)
        gStatus = "clsThreadGetPics.SetLVToolTipText Start"
        If LVItem.ListView IsNot Nothing AndAlso LVItem.ListView.InvokeRequired Then
            Dim d As New LVItemCallBack(AddressOf SetLVToolTipText)
            LVItem.ListView.Invoke(d, LVItem)
        Else
            Dim i As Integer = 0
            LVItem.ToolTipText = ""
            For Each SI As ListViewItem.ListViewSubItem In LVItem.SubItems
                LVItem.ToolTipText &= If(Parent.Columns.Count > i, Parent.Columns(i).Text, " ") & ": " & SI.Text
                If i = 0 Then LVItem.ToolTipText &= vbNewLine & GetLang("Folder", "Ordner: ", ClassName) & IO.Path.GetDirectoryName(LVItem.Name)
                i += 1
                If i < LVItem.SubItems.Count Then LVItem.ToolTipText &= vbNewLine
                If i > Parent.Columns.Count Then Exit For
            Next

        End If
    End Sub

    ''' <summary>
    ''' Uses the instance thumbnail size.
    ''' </summary>
    Private Function GetImageRawThumb(ByVal F As String, ByRef ptmpPath As String) As Image
        gStatus = "clsThreadGetPics.GetImageRawThumb Start"
        Return GetImageRawThumb(F, ptmpPath, Me._Thumbsize)
    End Function

    Private Function GetImageRawThumb(ByVal F As String, ByRef ptmpPath As String, ByVal pThumbSize As Integer) As Image
        gStatus = "clsThreadGetPics.GetImageRawThumb Start"
        ' The Using block disposes the converter after its result has been returned.
        Using x As New clsGrafics.clsGetImgThumbRaw()
            Return x.GetImageRawThumb(F, ptmpPath, pThumbSize)
        End Using
    End Function

    ''' <summary>
    ''' The thumbnail is drawn while the stream is still open, and the stream is closed in Finally.
    ''' Any failure while opening or decoding returns the DELETE image.
    ''' </summary>
    Private Function GetThumb(ByVal size As Integer, ByVal F As String, ByVal blnTransParent As Boolean) As Image
        gStatus = "clsThreadGetPics.GetThumb File Start"
        Dim fs As System.IO.FileStream = Nothing
        Try
            fs = New System.IO.FileStream(F, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Using img As Image = Image.FromStream(fs)
                Return GetThumb(size, img, blnTransParent)
            End Using
        Catch ex As Exception
            Return My.Resources.DELETE
        Finally
            If fs IsNot Nothing Then
                fs.Close()
                fs.Dispose()
                fs = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fits the image into a size-by-size square and centres it. An image that is already exactly
    ''' that size is returned as the same object, not a copy.
    ''' </summary>
    Private Function GetThumb(ByVal size As Integer, ByRef img As Image, Optional ByVal blnTransparent As Boolean = False) As Image
        gStatus = "clsThreadGetPics.GetThumb Img Start"
        If img.Size <> New Size(size, size) AndAlso Not img Is Nothing Then
            Dim bmTarget As Bitmap
            Dim ptfR As System.Drawing.Imaging.PixelFormat
            Dim TargetHeight, TargetWidth As Integer

            ' Graphics.FromImage cannot draw onto an indexed-format bitmap. So indexed sources,
            ' detected by "indexed" in the format name, and transparent requests get 32bppArgb;
            ' other sources keep their own format.
            If blnTransparent OrElse System.Enum.GetName(img.PixelFormat.GetType, img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
                ptfR = Imaging.PixelFormat.Format32bppArgb
            Else
                ptfR = img.PixelFormat
            End If

            bmTarget = New Bitmap(size, size, ptfR)

            Using grTarget As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmTarget)
                ' Sonderbehandlung für transparente Bilder, eventuell als Paramter übergeben
                If blnTransparent Then grTarget.Clear(Color.Transparent)

                Dim maxsided1 As Double = img.Width / img.Height
                ' Landscape fills the width and portrait or square fills the height. For example,
                ' 400x300 at 100 gives 100x75 drawn at (0,12), because CType rounds 12.5 to the
                ' even 12. 300x400 gives 75x100 at (12,0).
                If maxsided1 > 1 Then
                    TargetWidth = size
                    TargetHeight = CType(size / maxsided1, Integer)
                Else
                    TargetWidth = CType(size * maxsided1, Integer)
                    TargetHeight = size
                End If
                grTarget.DrawImage(img, CType((size - TargetWidth) / 2, Integer), CType((size - TargetHeight) / 2, Integer), TargetWidth, TargetHeight)
            End Using
            Return bmTarget
        Else
            Return img
        End If
    End Function

    ''' <summary>
    ''' An empty path throws before the Try, so the error escapes to the caller. The stream is
    ''' decoded with colour management and data validation off. Any other failure is logged and
    ''' returns Nothing, which SetImages turns into the placeholder.
    ''' </summary>
    Private Function GetThumbnailFast(ByVal Size As Integer, ByVal path As String, Optional ByRef LVitem As ListViewItem = Nothing, Optional ByVal blnTransparent As Boolean = False) As Image
        gStatus = "clsThreadGetPics.GetThumbnailFast Start"

        If String.IsNullOrEmpty(path) Then
            Throw New ApplicationException("Path is empty or nothing!")
        End If
        Dim img As Image
        Try
            RaiseCloseAllOpenFiles(LVitem, path)
            Using fs As System.IO.Stream = New System.IO.FileStream(path.Trim, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                Using img2 As Image = Image.FromStream(fs, False, False)
                    img = GetThumbFastFromImg(Size, img2, blnTransparent)

                    ' The original size and length are written only when an item is passed; the
                    ' folder mosaic passes Nothing.
                    If LVitem IsNot Nothing Then SetLVItemProps(LVitem, Nothing, img2.Size, fs.Length)
                End Using
                fs.Close()
            End Using
        Catch ex As Exception
            img = Nothing
            Try
                gLog.WriteException(ex, TraceEventType.Error, "Error Loading Image: " & path & " " & clsErrorHandling.MakeErrText(ex, "", False))
            Catch
            End Try
        End Try

        Return img
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing or zero-sized image. An image already at the target size comes
    ''' back as a new Bitmap copy, which the ByRef parameter also hands back to the caller.
    ''' </summary>
    Private Function GetThumbFastFromImg(ByVal Size As Integer, ByRef img As Image, Optional ByVal blnTransparent As Boolean = False) As Image
        gStatus = "clsThreadGetPics.GetThumbFastFromImg Start"
        If img Is Nothing Then Return img
        Dim cb As Image.GetThumbnailImageAbort = Nothing
        Try
            If img IsNot Nothing AndAlso img.Size = New Size(Size, Size) Then
                If img IsNot Nothing Then img = New Bitmap(img) ' Erstellt eine Kopie, die wir disposen können
                Return img
            End If

            If img.Width = 0 OrElse img.Height = 0 Then Return Nothing
            Dim bmTarget As Bitmap
            Dim ptfR As System.Drawing.Imaging.PixelFormat
            If blnTransparent OrElse System.Enum.GetName(img.PixelFormat.GetType, img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
                ptfR = Imaging.PixelFormat.Format32bppArgb
            Else
                ptfR = img.PixelFormat
            End If

            bmTarget = New Bitmap(Size, Size, ptfR)
            Using grTarget As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmTarget)
                If blnTransparent Then grTarget.Clear(Color.Transparent)

                Dim maxsided1 As Double = img.Width / img.Height
                Dim TargetWidth, TargetHeight As Integer
                If maxsided1 > 1 Then
                    TargetWidth = Size
                    TargetHeight = CType(Size / maxsided1, Integer)
                Else
                    TargetWidth = CType(Size * maxsided1, Integer)
                    TargetHeight = Size
                End If

                Dim img1 As Image
                Try
                    ' GetThumbnailImage needs an abort callback and data pointer, given here as
                    ' Nothing and zero. If it throws, the result comes from GetThumb's DrawImage
                    ' path instead.
                    img1 = img.GetThumbnailImage(TargetWidth, TargetHeight, cb, New IntPtr(0))
                    grTarget.DrawImage(img1, CType((Size - TargetWidth) / 2, Integer), CType((Size - TargetHeight) / 2, Integer), TargetWidth, TargetHeight)
                    img1.Dispose()
                Catch ex As Exception
                    img1 = Nothing
                End Try
                If img1 Is Nothing Then Return GetThumb(Size, img)
                Return bmTarget
            End Using
        Catch exIO As InvalidOperationException ' Object in use by another process

            Return Nothing ' Try again later on
        Catch ex As Exception
            Try
                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
            Catch
            End Try
            Return My.Resources.DELETE
        End Try
    End Function

    ''' <summary>
    ''' Draws up to Number random pictures from folder F as tiles on a thumbnail of BackImage.
    ''' Height is the grid side, roughly the square root rounded up through +0.99, and Number is
    ''' then rounded up to a square. Example: Size 100, Number 4, Border 5 gives Height 2 and Width
    ''' 100\2 - (2*2*5)\4 = 45, so tiles start at 5 and 50 on each axis.
    ''' </summary>
    Public Function GetPictureFolderImage(ByVal Size As Integer, ByVal F As String, ByVal BackImage As Image, ByVal Number As Integer, ByVal Border As Integer) As Image
        gStatus = "clsThreadGetPics.GetPictureFolderImage Start"
        Dim img(Number - 1) As Image
        Dim D As String
        Dim i As Integer
        Dim Count, Width, Height As Integer
        Dim PicExt As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(ShowRaw, RawExt, "")
        Dim tmpPath As String

        GetPictureFolderImage = Me.GetThumb(Size, BackImage)
        Dim fi() As String = System.IO.Directory.GetFiles(F)
        Dim files As System.Collections.Specialized.StringCollection
        files = GetPictureFiles(fi, PicExt)
        ' Fewer files shrink Number, though the grid may round back up. For example, 3 files give
        ' Height Int(1.73+0.99) = 2 and Number 4, leaving one tile empty. With no files the
        ' background thumbnail is dropped and Nothing is returned.
        If files.Count < Number Then Number = files.Count
        If files.Count <= 0 Then Return Nothing
        Height = Int(System.Math.Sqrt(Number) + 0.99)
        Number = CType(Math.Pow(Height, 2), Integer)
        ' r keeps the 1-based indexes already chosen. They are 1-based so the array's initial
        ' zeros never match a real pick.
        Dim iLast, X, Y As Integer, r(Number) As Integer
        Width = Size \ Height - 2 * Height * Border \ Number

        gStatus = "clsThreadGetPics.GetPictureFolderImage Found PicFiles: " & files.Count
        While (i < Number AndAlso i < files.Count)
            Count += 1
            ' Attempts are capped at ten times the file count, so repeated duplicate draws cannot
            ' loop forever.
            If Count > (files.Count * 10) Then
                Exit While
            End If
            iLast = Int(Rnd(1) * files.Count) + 1
            gStatus = "clsThreadGetPics.GetPictureFolderImage RANDOMIZING iRND = " & iLast
            D = files(iLast - 1)
            If Array.IndexOf(r, iLast) <> -1 Then
                gStatus = "clsThreadGetPics.GetPictureFolderImage File is already in Array " & D
            Else
                gStatus = "clsThreadGetPics.GetPictureFolderImage Found Picture " & D
                r(i) = iLast
                ' Raw files are converted directly at tile width.
                If Path.GetExtension(D).ToLower = RawExt Then
                    tmpPath = ""
                    img(i) = GetImageRawThumb(D, tmpPath, Width)
                    i += 1
                ElseIf ThumbsFast Then
                    ' Passing Nothing as the item keeps the folder tiles from writing into any
                    ' item's props, and transparency keeps the letterbox bands clear.
                    img(i) = GetThumbnailFast(Width, D, Nothing, True)
                    i += 1
                Else
                    img(i) = GetThumb(Width, D, True)
                    i += 1
                End If
            End If
        End While
        X = Height - 1
        Y = Height - 1
        gStatus = "clsThreadGetPics.GetPictureFolderImage Draw Images"
        ' The tile index is column*(Number\2)+row, so in a 2x2 grid tiles 0 and 1 fill the first
        ' column and 2 and 3 the second. Each tile is disposed right after it is drawn.
        Using gr As Graphics = Graphics.FromImage(GetPictureFolderImage)
            For iLast = 0 To X
                For i = 0 To Y
                    Dim im As Integer = iLast * (Number \ 2) + i
                    If img(im) IsNot Nothing AndAlso im < Number Then
                        gr.DrawImage(img(im), iLast * Width + Border, i * Width + Border, Width, Width)
                        img(im).Dispose()
                        img(im) = Nothing
                    End If
                Next
            Next
        End Using
        Return GetPictureFolderImage
    End Function

    ''' <summary>
    ''' The trailing "." makes the last listed extension end with a dot as well, so Ext &amp; "."
    ''' only matches whole entries. Names without an extension are skipped.
    ''' </summary>
    Private Function GetPictureFiles(ByVal files() As String, ByVal PicExt As String) As System.Collections.Specialized.StringCollection
        Dim PicFiles As New System.Collections.Specialized.StringCollection
        Dim Ext As String
        PicExt &= "."
        For Each fn As String In files
            Ext = System.IO.Path.GetExtension(fn).ToLower()
            If Not String.IsNullOrEmpty(Ext) AndAlso PicExt.IndexOf(Ext & ".") <> -1 Then
                PicFiles.Add(fn)
            End If
        Next
        Return PicFiles
    End Function

    ''' <summary>
    ''' Returns the first free name in the temp folder, e.g. "pic.jpg" gives "pic.tmp0.jpg", then
    ''' "pic.tmp1.jpg" and so on. A given Ext replaces the file's own extension.
    ''' </summary>
    Private Function getTmpFile(ByVal f As String, Optional ByVal Ext As String = "") As String
        If Ext = "" Then
            Ext = System.IO.Path.GetExtension(f)
        End If
        Dim i As Integer
        Dim tmp As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, System.IO.Path.GetFileNameWithoutExtension(f) & ".tmp" & i & Ext)
        While System.IO.File.Exists(tmp)
            i += 1
            tmp = System.IO.Path.Combine(System.IO.Path.GetTempPath, System.IO.Path.GetFileNameWithoutExtension(f) & ".tmp" & i & Ext)
        End While
        Return tmp
    End Function

    Delegate Sub SetImagesCallBack(ByRef imgLarge As Image, ByRef imgSmall As Image, ByVal f As String)
    ''' <summary>
    ''' Runs on the Parent's thread. Both lists get key f, and ImageIndex is the large list's last
    ''' index, which relies on the two lists growing together. When either thumbnail is missing, the
    ''' placeholder goes into both lists, so their indexes stay aligned.
    ''' </summary>
    Private Sub SetImages(ByRef imgLarge As Image, ByRef imgSmall As Image, ByVal f As String)
        If Parent.InvokeRequired Then
            Dim d As New SetImagesCallBack(AddressOf SetImages)
            Parent.Invoke(d, imgLarge, imgSmall, f)
        Else
            If imgLarge IsNot Nothing AndAlso imgSmall IsNot Nothing Then
                Parent.LargeImageList.Images.Add(f, imgLarge)
                Parent.SmallImageList.Images.Add(f, imgSmall)
                LVItem.ImageIndex = Parent.LargeImageList.Images.Count - 1
            Else
                Parent.LargeImageList.Images.Add(f, My.Resources.DELETE)
                Parent.SmallImageList.Images.Add(f, My.Resources.DELETE)
                LVItem.ImageIndex = Parent.LargeImageList.Images.Count - 1
            End If
        End If
    End Sub
End Class
