' Builds the thumbnails for one ListViewItem on a thread-pool worker and adds a large picture and
' a 32-pixel small picture to the parent control's two image lists. Start queues GetPicsForLVItem,
' which reads the item's LVItemProps tag and picks a path: a raw file converted through a helper,
' an ordinary picture file loaded whole or through the faster thumbnail routine, a folder drawn as
' a grid of random pictures, or the DELETE placeholder. GetLargeSmallImage and its fast variants
' then hand both pictures to SetImages. Most changes to controls go through methods that re-invoke
' themselves on the UI thread. The public fields must be set before Start, and the drawing counter
' raised in Start is lowered when the worker ends.
Imports System.Threading
Imports LibBrabeTro
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Class clsThreadGetPics
  ''' <summary>
  ''' These delegates match the signatures of the setter methods below, so each setter can pass
  ''' itself to Control.Invoke when it is called off the UI thread.
  ''' </summary>
  Public Delegate Sub SetImagesCallBack(ByRef imgLarge As Image, ByRef imgSmall As Image, F As String)
  Public Delegate Sub SetLVItemImageIndexCallBack(ByRef LVitem As ListViewItem, ImageIndex As Integer)
  Public Delegate Sub SetLVItemPropsCallBack(ByRef LVitem As ListViewItem, ByRef pImg As Image, ByRef Size As Size, length As Long, FileName As String, Number As Integer)
  Public Delegate Sub LVItemCallBack(ByRef LVItem As ListViewItem)
  Private Const ClassName As String = "clsThreadGetPics"

  Public LVItem As ListViewItem

  Public Parent As ucPictureListview

  Public img As Image
  Public RawCommand As String
  Public RawFastCommand As String
  Public RawProgram As String
  Public RawExt As String
  Public ShowRaw As Boolean
  Public SaveRawThumbs As Boolean
  ''' <summary>
  ''' Edge length in pixels of the square large thumbnail; the small one is always 32.
  ''' </summary>
  Public _Thumbsize As Integer
  ''' <summary>
  ''' Selects the routines built on Image.GetThumbnailImage instead of full-size drawing.
  ''' </summary>
  Public ThumbsFast As Boolean
  ''' <summary>
  ''' Forces a reload of items that already have an image index, and is also required for the retry
  ''' loop in GetPicsForLVItem.
  ''' </summary>
  Public Refresh As Boolean
  ''' <summary>
  ''' When set, the worker disposes img and clears it in its Finally block.
  ''' </summary>
  Public blnDisposeImg As Boolean
  Private _Finished As Boolean
  ''' <summary>
  ''' INCIsDrawing here is balanced only by DECIsDrawing in the worker's Finally, so the counter
  ''' stays raised until the queued work has run.
  ''' </summary>
  Public Sub Start()
    Finished = False
    Call clsGrafics.INCIsDrawing()
    gStatus = ClassName & ".Start QueueUserWorkItem"
    ThreadPool.QueueUserWorkItem(AddressOf GetPicsForLVItem)
  End Sub
  Public Property Finished() As Boolean
    Get
      Return _Finished
    End Get
    Set(value As Boolean)
      _Finished = value
    End Set
  End Property
  ''' <summary>
  ''' The Do loop normally runs once; Continue Do repeats it only from the retry handler after an
  ''' exception.
  ''' </summary>
  Public Sub GetPicsForLVItem(stateInfo As Object)
    gStatus = ClassName & ".GetPicsForLVItem Start"
    Dim Tmp As String = ""
    _Finished = False
    Dim i As Int32
    Try
      ' Exit Try still runs the Finally block, so the counter is lowered and Finished is set even
      ' when nothing is loaded.
      If LVItem.ImageIndex <> -1 AndAlso Not Refresh Then Exit Try
      Dim LVProps As LVItemProps = DirectCast(LVItem.Tag, LVItemProps)
      Dim F As String = LVProps.Path
      Do
        Try
          If img Is Nothing Then
            gStatus = ClassName & ".GetPicsForLVItem Load Images"
            ' The empty branch lets a non-folder item flagged as a file go on to loading; any
            ' other item whose path is not an existing file jumps to the folder handling.
            If Not LVProps.isFolder AndAlso LVProps.isFile Then
            ElseIf Not System.IO.File.Exists(F) Then
              GoTo CheckIsDir
            End If
            gStatus = ClassName & ".GetPicsForLVItem Load Images File: " & F
            Dim Ext As String = System.IO.Path.GetExtension(F).ToLower()
            ' For raw files the helper reports a temporary file through Tmp, which is deleted once
            ' the thumbnails are made.
            If Ext = RawExt AndAlso ShowRaw AndAlso Not String.IsNullOrEmpty(RawProgram) Then
              Using img = GetImageRawThumb(F, Tmp)
                If img IsNot Nothing Then
                  GetLargeSmallImage(img, F)
                End If
              End Using
              If Tmp = "" Then
              Else
                Try
                  System.IO.File.Delete(Tmp)
                Catch ex As IO.IOException
                  MsgBox(ex.Message)
                End Try
              End If
              Exit Do
            ElseIf String.IsNullOrEmpty(Ext) OrElse ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(Ext & ".") = -1 Then
            Else
              ' A non-null Img in the tag means the picture is held in memory; SetLVItemProps
              ' marks such items pink, so the pink is reset before the file on disk is read
              ' instead.
              If LVProps.Img Is Nothing Then
                If LVItem.BackColor = Color.Pink Then LVItem.BackColor = Color.White
                If Not ThumbsFast Then
                  RaiseCloseAllOpenFiles(LVItem, F)
                  ' FileShare.ReadWrite lets the file be read while other processes hold it open
                  ' for writing.
                  Using stream = New IO.FileStream(F, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Try
                      Using tmpimg = Image.FromStream(stream, clsGrafics.UseEmbeddedColorProfile)
                        ' The file's real dimensions and byte length are recorded before the
                        ' picture is shrunk.
                        SetLVItemProps(LVItem, Nothing, tmpimg.Size, stream.Length)
                        GetLargeSmallImage(tmpimg, F)
                      End Using
                    Catch exc As Runtime.InteropServices.ExternalException When exc.ErrorCode = -2147467259
                      img = My.Resources.Resources.DELETE
                      SetLVItemProps(LVItem, Nothing, img.Size, stream.Length)
                      GetLargeSmallImage(img, F)
                    Catch exArg As ArgumentException
                      img = My.Resources.Resources.DELETE
                      SetLVItemProps(LVItem, Nothing, img.Size, stream.Length)
                      GetLargeSmallImage(img, F)
                    Catch exc As Exception
                      Throw exc
                    Finally
                      stream.Close()
                    End Try
                  End Using
                Else
                  GetLargeSmallImageFast(LVItem, F)
                End If
              Else
                ' Thumbnails are made from the picture already stored in the tag, without reading
                ' the file.
                img = DirectCast(LVItem.Tag, LVItemProps).Img
                If Not ThumbsFast Then
                  GetLargeSmallImage(img, F)
                Else
                  GetLargeSmallImageFast(img, F)
                End If
              End If
            End If
            Exit Do
' A folder becomes a grid of up to 4 of its pictures with a border of _Thumbsize \ 20, for example
' 10 pixels at 200; a path that is neither file nor folder gets the placeholder.
CheckIsDir:
            If LVProps.isFolder OrElse System.IO.Directory.Exists(F) Then
              gStatus = ClassName & ".GetPicsForLVItem Load Images Directory: " & F
              Using img = GetPictureFolderImage(_Thumbsize, F, clsGrafics.bgImage, 4, _Thumbsize \ 20)
                If img IsNot Nothing Then
                  GetLargeSmallImage(img, F)
                End If
              End Using
            Else
              img = My.Resources.Resources.DELETE
              GetLargeSmallImage(img, F)
            End If
            Exit Do
          End If
          ' Reached only when img was already set before the worker ran.
          If Not ThumbsFast Then
            GetLargeSmallImage(img, F)
          Else
            GetLargeSmallImageFast(img, F)
          End If
        Catch exArg As ArgumentException
          img = My.Resources.Resources.DELETE
          GetLargeSmallImage(img, F)
        Catch exc As Exception When Not exc.GetType Is GetType(ApplicationException)
          i += 1
          Thread.Sleep(500)
          If i <= 50 AndAlso Refresh Then
            If i > 40 AndAlso MessageBox.Show(String.Format(GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbCrLf & "Zugriff wiederholen?", "general"), F), "Error reading file!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
              Continue Do
            ElseIf i <= 40 Then
              Continue Do
            End If
          End If
          clsErrorHandling.HandleError(exc, "ucPictureListview.GetPicsForLVItem")
          SetLVItemImageIndex(LVItem, -1)
        End Try
        ' Leaving here after a success keeps the loop single-pass.
        Exit Do
      Loop
    Catch exc As Exception
      clsErrorHandling.HandleError(exc, ClassName & ".GetPicsForLVItem")
    Finally
      If blnDisposeImg AndAlso Not img Is Nothing Then
        img.Dispose()
        img = Nothing
      End If
      clsGrafics.DECIsDrawing()
      _Finished = True
    End Try
    gStatus = ClassName & ".GetPicsForLVItem Finished"
  End Sub
  ''' <summary>
  ''' The small picture is scaled from the large one, not from the original, so only one large-scale
  ''' draw of the full picture is done.
  ''' </summary>
  Private Sub GetLargeSmallImage(ByRef img As Image, F As String)
    Dim imgLarge, imgSmall As Image
    imgLarge = GetThumb(_Thumbsize, img, False)
    ' A picture already of thumbnail size comes back as itself, and img may be disposed after this.
    If imgLarge Is img Then imgLarge = New Bitmap(img)
    imgSmall = GetThumb(32, imgLarge, False)
    SetImages(imgLarge, imgSmall, F)
  End Sub
  Private Sub GetLargeSmallImageFast(ByRef img As Image, F As String)
    Dim imgLarge, imgSmall As Image
    imgLarge = GetThumbFastFromImg(_Thumbsize, img, False)
    ' A picture already of thumbnail size comes back as itself, and img may be disposed after this.
    If imgLarge Is img Then imgLarge = New Bitmap(img)
    imgSmall = GetThumbFastFromImg(32, imgLarge, False)
    SetImages(imgLarge, imgSmall, F)
  End Sub
  ''' <summary>
  ''' Loads straight from the file; when GetThumbnailFast returns Nothing, SetImages stores the
  ''' placeholder for this key.
  ''' </summary>
  Private Sub GetLargeSmallImageFast(ByRef LVItem As ListViewItem, F As String)
    Dim imgLarge, imgSmall As Image
    imgLarge = GetThumbnailFast(_Thumbsize, F, LVItem, False)
    imgSmall = GetThumbFastFromImg(32, imgLarge, False)
    SetImages(imgLarge, imgSmall, F)
  End Sub
  ''' <summary>
  ''' Subitem 1 holds the size text and subitem 5 the dimensions, matching the order AddLVSubItems
  ''' creates. A zero length, a 0x0 size, a Nothing file name or a negative number leaves the stored
  ''' value unchanged.
  ''' </summary>
  Public Sub SetLVItemProps(ByRef LVitem As ListViewItem, ByRef pImg As Image, ByRef Size As Size, length As Long, Optional FileName As String = Nothing, Optional Number As Integer = -1)
    gStatus = ClassName & ".SetLVItemProps Start"
    If LVitem Is Nothing Then Exit Sub
    If LVitem.ListView IsNot Nothing AndAlso LVitem.ListView.InvokeRequired Then
      Dim d As New SetLVItemPropsCallBack(AddressOf SetLVItemProps)
      LVitem.ListView.Invoke(d, New Object() {LVitem, pImg, Size, length, FileName, Number})
      Exit Sub
    End If
    Dim lvprops As LVItemProps
    If LVitem.Tag IsNot Nothing Then
      lvprops = DirectCast(LVitem.Tag, LVItemProps)
    Else
      lvprops = New LVItemProps
      LVitem.Tag = lvprops
    End If
    lvprops.Img = pImg
    If Not pImg Is Nothing Then
      ' Pink marks items whose picture is held in the tag; only white and pink are switched, so
      ' other colours survive.
      If LVitem.BackColor = Color.White Then LVitem.BackColor = Color.Pink
    Else
      If LVitem.BackColor = Color.Pink Then LVitem.BackColor = Color.White
    End If
    If length > 0 Then
      'Sub Length
      If LVitem.SubItems.Count > 1 Then
        Dim sub_item As ListViewItem.ListViewSubItem = LVitem.SubItems(1)
        ' Up to 1 MiB the size shows in KB, above that in MB: 524288 bytes gives "512.0KB",
        ' 3145728 gives "3.0MB", and 512 bytes gives ".5KB" because "#" drops the leading zero.
        If length <= 1024 * 1024 Then
          sub_item.Text = (length / 1024.0).ToString("#,###.0\K\B")
        Else
          sub_item.Text = (length / 1024.0 / 1024.0).ToString("#,###.0\M\B")
        End If
        LVitem.SubItems(1).Tag = length
      End If
      'TAG
      lvprops.Length = length
    End If
    ' A 0x0 size means unknown, so the in-memory picture's size is used if one was passed.
    If Size <> New Size(0, 0) Then
      lvprops.Size = Size
      If LVitem.SubItems.Count > 5 Then
        LVitem.SubItems(5).Text = Size.Width & "X" & Size.Height
        LVitem.SubItems(5).Tag = Size
      End If
    Else
      If Not pImg Is Nothing Then
        lvprops.Size = pImg.Size
        If LVitem.SubItems.Count > 5 Then
          LVitem.SubItems(5).Text = pImg.Size.Width & "X" & pImg.Size.Height
          LVitem.SubItems(5).Tag = pImg.Size
        End If
      End If
    End If
    SetLVToolTipText(LVitem)

    If FileName IsNot Nothing Then
      lvprops.Path = FileName
    End If
    If Number >= 0 Then
      lvprops.Number = Number
    End If
  End Sub
  Public Sub SetLVItemImageIndex(ByRef LVitem As ListViewItem, pImageIndex As Integer)
    gStatus = ClassName & ".SetLVItemImageIndex Start"
    If LVitem Is Nothing Then Exit Sub
    If LVitem.ListView IsNot Nothing AndAlso LVitem.ListView.InvokeRequired Then
      Dim d As New SetLVItemImageIndexCallBack(AddressOf SetLVItemImageIndex)
      LVitem.ListView.Invoke(d, New Object() {LVitem, pImageIndex})
    Else
      LVitem.ImageIndex = pImageIndex
    End If
  End Sub
  ''' <summary>
  ''' Appends subitems in the order size, last write, creation, last access, dimensions, which gives
  ''' indices 1 to 5. An item with more than one subitem is taken as already filled. The count is
  ''' checked before marshalling, so the check runs on the calling thread.
  ''' </summary>
  Private Sub AddLVSubItems(ByRef LVItem As ListViewItem)
    Dim Name As String = LVItem.Name
    Dim Length As Long
    Dim fInf As IO.FileInfo = Nothing
    Dim dInf As IO.DirectoryInfo = Nothing
    Dim LVProps As LVItemProps = DirectCast(LVItem.Tag, LVItemProps)
    If LVItem.SubItems.Count > 1 Then
      Exit Sub 'Already has Subitems
    End If
    If LVItem.ListView IsNot Nothing AndAlso LVItem.ListView.InvokeRequired Then
      Dim d As New LVItemCallBack(AddressOf AddLVSubItems)
      LVItem.ListView.Invoke(d, New Object() {LVItem})
      Exit Sub
    End If
    If Not String.IsNullOrEmpty(Name) Then
      If ClsGlobal.DirectoryExists(Name) Then
        dInf = New IO.DirectoryInfo(Name)
        Length = 0
      Else
        If System.IO.File.Exists(Name) Then
          fInf = New System.IO.FileInfo(Name)
          ' A length already stored in the tag wins over the length on disk; for a folder the
          ' length is 0, shown as ".0KB".
          Length = If(LVProps.Length > 0, LVProps.Length, fInf.Length)
        Else
          Length = LVProps.Length
        End If
      End If
      Dim SubItem As ListViewItem.ListViewSubItem
      With LVItem.SubItems
        If Length <= 1024 * 1024 Then
          SubItem = .Add((Length / 1024.0).ToString("#,###.0\K\B"))
        Else
          SubItem = .Add((Length / 1024.0 / 1024.0).ToString("#,###.0\M\B"))
        End If
      End With
      SubItem.Tag = Length
      If Not fInf Is Nothing Then
        SubItem = LVItem.SubItems.Add(fInf.LastWriteTime.ToString)
        SubItem.Tag = fInf.LastWriteTime
        ' The parent's creation-date range widens from file items only; an unset date (Nothing) is
        ' replaced by the first value.
        If Parent.MinCreateDate = Nothing OrElse fInf.CreationTime < Parent.MinCreateDate Then Parent.MinCreateDate = fInf.CreationTime
        If Parent.MaxCreateDate = Nothing OrElse fInf.CreationTime > Parent.MaxCreateDate Then Parent.MaxCreateDate = fInf.CreationTime
        SubItem = LVItem.SubItems.Add(fInf.CreationTime.ToString)
        SubItem.Tag = fInf.CreationTime
        SubItem = LVItem.SubItems.Add(fInf.LastAccessTime.ToString)
        SubItem.Tag = fInf.LastAccessTime
      ElseIf Not dInf Is Nothing Then
        SubItem = LVItem.SubItems.Add(dInf.LastWriteTime.ToString)
        SubItem.Tag = dInf.LastWriteTime
        SubItem = LVItem.SubItems.Add(dInf.CreationTime.ToString)
        SubItem.Tag = dInf.CreationTime
        SubItem = LVItem.SubItems.Add(dInf.LastAccessTime.ToString)
        SubItem.Tag = dInf.LastAccessTime
      Else
        SubItem = LVItem.SubItems.Add("")
        SubItem.Tag = 0
        SubItem = LVItem.SubItems.Add("")
        SubItem.Tag = 0
        SubItem = LVItem.SubItems.Add("")
        SubItem.Tag = 0
      End If
      SubItem = LVItem.SubItems.Add(LVProps.Size.Width & "X" & LVProps.Size.Height)
      SubItem.Tag = LVProps.Size
    End If
  End Sub
  ''' <summary>
  ''' Builds one "column header: subitem text" line per subitem, plus a folder line after the first
  ''' one. Subitems with no matching column get a blank header, and the loop stops once i passes the
  ''' column count.
  ''' </summary>
  Private Sub SetLVToolTipText(ByRef LVItem As ListViewItem)
    gStatus = ClassName & ".SetLVToolTipText Start"
    If LVItem.ListView IsNot Nothing AndAlso LVItem.ListView.InvokeRequired Then
      Dim d As New LVItemCallBack(AddressOf SetLVToolTipText)
      LVItem.ListView.Invoke(d, New Object() {LVItem})
    Else
      Dim i As Int32 = 0
      LVItem.ToolTipText = ""
      For Each SubItem As ListViewItem.ListViewSubItem In LVItem.SubItems
        LVItem.ToolTipText &= If(Parent.Columns.Count > i, Parent.Columns(i).Text, " ") & ": " & SubItem.Text
        If i = 0 Then
          LVItem.ToolTipText &= vbCrLf & GetLang("Folder", "Ordner: ", ClassName) & IO.Path.GetDirectoryName(LVItem.Name)
        End If
        i += 1
        If i < LVItem.SubItems.Count Then
          LVItem.ToolTipText &= vbCrLf
        End If
        If i > Parent.Columns.Count Then
          Exit For
        End If
      Next
    End If
  End Sub
  Private Function GetImageRawThumb(F As String, ByRef ptmpPath As String) As Image
    gStatus = ClassName & ".GetImageRawThumb Start"
    Return GetImageRawThumb(F, ptmpPath, _Thumbsize)
  End Function
  ''' <summary>
  ''' ptmpPath receives the path of any temporary file the raw conversion made, and the caller
  ''' deletes it.
  ''' </summary>
  Private Function GetImageRawThumb(F As String, ByRef ptmpPath As String, pThumbSize As Integer) As Image
    gStatus = ClassName & ".GetImageRawThumb Start"
    Using RT As New clsGrafics.clsGetImgThumbRaw
      Return RT.GetImageRawThumb(F, ptmpPath, pThumbSize)
    End Using
  End Function

  ''' <summary>
  ''' Any failure to open or decode the file yields the DELETE placeholder, not an exception.
  ''' </summary>
  Private Function GetThumb(size As Integer, F As String, blnTransParent As Boolean) As Image
    gStatus = ClassName & ".GetThumb File Start"
    Dim st As IO.FileStream = Nothing
    Try
      st = New IO.FileStream(F, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
      Using orig = System.Drawing.Image.FromStream(st)
        Return GetThumb(size, orig, blnTransParent)
      End Using
    Catch ex As Exception
      Return My.Resources.Resources.DELETE
    Finally
      If Not st Is Nothing Then
        st.Close()
        st.Dispose()
        st = Nothing
      End If
    End Try
  End Function
  ''' <summary>
  ''' Scales to fit a square of the given size and centres it. With size 100, a 400x200 picture has
  ''' ratio 2 and is drawn 100x50 at (0,25); a 200x400 picture is drawn 50x100 at (25,0). A picture
  ''' already exactly size x size is returned as the same object.
  ''' </summary>
  Private Function GetThumb(size As Integer, ByRef img As Image, Optional blnTransparent As Boolean = False) As Image
    gStatus = ClassName & ".GetThumb Img Start"
    If img.Size = New Size(size, size) OrElse img Is Nothing Then
      Return img
    End If
    Dim retImg As Bitmap
    Dim iWidth As Int32
    Dim iHeight As Int32
    Dim PF As System.Drawing.Imaging.PixelFormat
    ' Indexed pixel formats are replaced by 32-bit ARGB because Graphics.FromImage cannot draw on
    ' an indexed bitmap.
    If blnTransparent OrElse System.Enum.GetName(img.PixelFormat.GetType, img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
      PF = Drawing.Imaging.PixelFormat.Format32bppArgb
    Else
      PF = img.PixelFormat
    End If
    retImg = New Bitmap(size, size, PF)
    Using gr As Graphics = Graphics.FromImage(retImg)
      If blnTransparent Then gr.Clear(Color.Transparent) 'Clear graphic
      Dim dRatioWH As Double = img.Width / img.Height

      If dRatioWH > 1 Then
        iWidth = size
        iHeight = size / dRatioWH
      Else
        iWidth = size * dRatioWH
        iHeight = size
      End If
      gr.DrawImage(img, CInt((size - iWidth) / 2), CInt((size - iHeight) / 2), iWidth, iHeight)
    End Using
    Return retImg
  End Function

  ''' <summary>
  ''' Decodes without validating image data to save time, and records the original dimensions and
  ''' length on the item when one is given. Load errors are logged and give Nothing; an empty path
  ''' throws an ApplicationException instead.
  ''' </summary>
  Private Function GetThumbnailFast(Size As Integer, path As String, Optional ByRef LVitem As ListViewItem = Nothing, Optional blnTransparent As Boolean = False) As Image
    gStatus = ClassName & ".GetThumbnailFast Start"
    If String.IsNullOrEmpty(path) Then Throw New ApplicationException("Path is empty or nothing!")
    Dim Img As Image
    Try
      RaiseCloseAllOpenFiles(LVitem, path)
      Using stream = New System.IO.FileStream(path.Trim, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Using tmpImg As Image = System.Drawing.Image.FromStream(stream, False, False)
          Img = GetThumbFastFromImg(Size, tmpImg, blnTransparent)
          If Not LVitem Is Nothing Then
            SetLVItemProps(LVitem, Nothing, tmpImg.Size, stream.Length)
          End If
        End Using
        stream.Close()
      End Using
    Catch ex As Exception
      Img = Nothing
      Try
        gLog.WriteException(ex, Diagnostics.TraceEventType.Error, "Error Loading Image: " & path & " " & clsErrorHandling.MakeErrText(ex, "", False))
      Catch
      End Try
    End Try
    Return Img
  End Function
  ''' <summary>
  ''' Uses Image.GetThumbnailImage, which can take a thumbnail stored inside the file, and falls
  ''' back to GetThumb if that call fails. A picture already at the target size is copied into a new
  ''' Bitmap, and the copy is written back through img. Zero width or height gives Nothing.
  ''' </summary>
  Private Function GetThumbFastFromImg(Size As Integer, ByRef img As Image, Optional blnTransparent As Boolean = False) As Image
    gStatus = ClassName & ".GetThumbFastFromImg Start"
    If img Is Nothing Then Return img
    Try
      If img IsNot Nothing AndAlso img.Size <> New Size(Size, Size) Then
        If img.Width = 0 OrElse img.Height = 0 Then
          Return Nothing
        End If
        Dim iWidth As Int32
        Dim iHeight As Int32
        Dim PF As System.Drawing.Imaging.PixelFormat
        If blnTransparent OrElse System.Enum.GetName(img.PixelFormat.GetType, img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
          PF = Drawing.Imaging.PixelFormat.Format32bppArgb
        Else
          PF = img.PixelFormat
        End If
        Dim retImg As Bitmap = New Bitmap(Size, Size, PF)
        Using gr As Graphics = Graphics.FromImage(retImg)
          If blnTransparent Then gr.Clear(Color.Transparent) 'Clear graphic
          Dim dRatioWH As Double = img.Width / img.Height
          If dRatioWH > 1 Then
            iWidth = Size
            iHeight = Size / dRatioWH
          Else
            iWidth = Size * dRatioWH
            iHeight = Size
          End If
          Dim imgThumb As Image
          Try
            imgThumb = img.GetThumbnailImage(iWidth, iHeight, Nothing, Nothing)
            gr.DrawImage(imgThumb, CInt((Size - iWidth) / 2), CInt((Size - iHeight) / 2), iWidth, iHeight)
            imgThumb.Dispose()
          Catch ex As Exception
            imgThumb = Nothing
          End Try
          If imgThumb Is Nothing Then Return GetThumb(Size, img)
        End Using
        Return retImg
      Else
        If Not img Is Nothing Then
          img = New Bitmap(img)
        End If
        Return img
      End If
    Catch ex As System.InvalidOperationException
      Return Nothing
    Catch ex As Exception
      Try
        gLog.WriteException(ex, Diagnostics.TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
      Catch
      End Try
      Return My.Resources.Resources.DELETE
    End Try
  End Function
  ''' <summary>
  ''' Picks random distinct pictures from the folder and paints them as square tiles over the
  ''' background. The grid side is the square root of the picture count rounded up (adding 0.99
  ''' before Int), and Number becomes its square. Example: Size 200, 3 pictures, Border 10 gives Max
  ''' 2, Number 4, and SizeNew = 100 - 40 \ 4 = 90, with tiles at 10 and 100 in each direction.
  ''' </summary>
  Public Function GetPictureFolderImage(Size As Integer, F As String, BackImage As Image, Number As Integer, Border As Integer) As Image
    gStatus = ClassName & ".GetPictureFolderImage Start"
    Dim cnt As Integer
    Dim tiles(Number - 1) As Image
    ' Raw files join the picture list only when ShowRaw is set.
    Dim PicExt As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(ShowRaw, RawExt, "")
    Dim imgF As Image = GetThumb(Size, BackImage, False)
    Dim x1, y1 As Int32
    Dim AllFiles() As String = System.IO.Directory.GetFiles(F)
    Dim Piccollection As StringCollection = GetPictureFiles(AllFiles, PicExt)
    Dim Max As Int32
    Dim iRND As Integer
    Dim RNDNR() As Int32
    If Piccollection.Count < Number Then
      Number = Piccollection.Count
    End If
    ' A folder with no pictures returns Nothing, and the caller then adds no image.
    If Piccollection.Count <= 0 Then Return Nothing
    Max = Int(Math.Sqrt(Number) + 0.99)
    Number = Max ^ 2
    ReDim RNDNR(Number)
    Dim SizeNew As Int32 = Size \ Max - 2 * Max * Border \ Number
    gStatus = ClassName & ".GetPictureFolderImage Found PicFiles: " & Piccollection.Count
    Dim NewPicIdx As Integer = 0
    Dim Ext, FN As String
    Dim x, y As Int32
    ' RNDNR stores the 1-based picks, so its default zeros never match a pick, and repeats are
    ' skipped. The cnt limit of ten tries per picture ends the loop even if the random draws keep
    ' repeating.
    While NewPicIdx < Number AndAlso NewPicIdx < Piccollection.Count
      cnt += 1
      If cnt > Piccollection.Count * 10 Then
        Exit While
      End If
      iRND = Int(Rnd(1) * Piccollection.Count) + 1
      gStatus = ClassName & ".GetPictureFolderImage RANDOMIZING iRND = " & iRND
      FN = Piccollection(iRND - 1)
      If Array.IndexOf(RNDNR, iRND) = -1 Then
        gStatus = ClassName & ".GetPictureFolderImage Found Picture " & FN
        RNDNR(NewPicIdx) = iRND
        Ext = System.IO.Path.GetExtension(FN).ToLower
        If Ext = RawExt Then
          tiles(NewPicIdx) = GetImageRawThumb(FN, "", SizeNew)
          NewPicIdx += 1
        Else
          If ThumbsFast Then
            tiles(NewPicIdx) = GetThumbnailFast(SizeNew, FN, Nothing, True)
            NewPicIdx += 1
          Else
            tiles(NewPicIdx) = GetThumb(SizeNew, FN, True)
            NewPicIdx += 1
          End If
        End If
      Else
        gStatus = ClassName & ".GetPictureFolderImage File is already in Array " & FN
      End If
    End While
    x1 = Max - 1
    y1 = Max - 1
    gStatus = ClassName & ".GetPictureFolderImage Draw Images"
    ' Tiles are painted onto imgF, BackImage scaled to Size, and imgF is returned.
    Using g = Graphics.FromImage(imgF)
      For x = 0 To x1
        For y = 0 To y1
          ' In the 2x2 grid this index is x*2+y, so the tiles fill each column from top to bottom;
          ' each tile is disposed once drawn.
          NewPicIdx = x * (Number \ 2) + y
          If tiles(NewPicIdx) IsNot Nothing AndAlso NewPicIdx < Number Then
            g.DrawImage(tiles(NewPicIdx), x * SizeNew + Border, y * SizeNew + Border, SizeNew, SizeNew)
            tiles(NewPicIdx).Dispose()
            tiles(NewPicIdx) = Nothing
          End If
        Next
      Next
    End Using
    Return imgF
  End Function
  ''' <summary>
  ''' Uses the same trailing-dot matching as GetPicsForLVItem, so an extension matches only a whole
  ''' entry in the list.
  ''' </summary>
  Private Function GetPictureFiles(files() As String, PicExt As String) As StringCollection
    Dim ListImage As New StringCollection
    PicExt &= "."
    Dim Ext As String
    For Each file As String In files
      Ext = System.IO.Path.GetExtension(file).ToLower
      If Not String.IsNullOrEmpty(Ext) AndAlso PicExt.IndexOf(Ext & ".") <> -1 Then
        ListImage.Add(file)
      End If
    Next
    Return ListImage
  End Function
  ''' <summary>
  ''' Produces a free name in the temp folder by counting up: "photo.jpg" gives "photo.tmp0.jpg",
  ''' then "photo.tmp1.jpg" if that one exists.
  ''' </summary>
  Private Function getTmpFile(f As String, Optional Ext As String = "") As String
    If Ext = "" Then
      Ext = System.IO.Path.GetExtension(f)
    End If
    Dim i As Integer
    Dim tmpF As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetFileNameWithoutExtension(f) & ".tmp" & i & Ext)
    While IO.File.Exists(tmpF)
      i += 1
      tmpF = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetFileNameWithoutExtension(f) & ".tmp" & i & Ext)
    End While
    Return tmpF
  End Function
  ''' <summary>
  ''' Both lists receive one entry under key F on every call, so their counts stay equal and the
  ''' last index of the large list is valid for the small list too. If either picture is missing,
  ''' both get the placeholder so the lists stay in step.
  ''' </summary>
  Private Sub SetImages(ByRef imgLarge As Image, ByRef imgSmall As Image, F As String)
    If Parent.InvokeRequired Then
      Dim d As New SetImagesCallBack(AddressOf SetImages)
      Parent.Invoke(d, New Object() {imgLarge, imgSmall, F})
    Else
      If imgLarge IsNot Nothing AndAlso imgSmall IsNot Nothing Then
        Parent.LargeImageList.Images.Add(F, imgLarge)
        Parent.SmallImageList.Images.Add(F, imgSmall)
        LVItem.ImageIndex = Parent.LargeImageList.Images.Count - 1
      Else
        Parent.LargeImageList.Images.Add(F, My.Resources.DELETE)
        Parent.SmallImageList.Images.Add(F, My.Resources.DELETE)
        LVItem.ImageIndex = Parent.LargeImageList.Images.Count - 1
      End If
    End If
  End Sub
End Class
