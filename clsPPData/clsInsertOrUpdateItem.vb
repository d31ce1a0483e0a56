' Adds or updates one picture file, either local or fetched through clsFTPWebDav, as a row of the
' dsPP dataset inside a SQLite transaction, and stores its thumbnails. A worker fills the public
' fields and runs InsertOrUpdateItemStart, which passes them to InsertOrUpdateItem, keeps the row
' in Result, then signals the wait handle and the parent's thread counter. InsertOrUpdateItem
' reads EXIF data for comments and dates, calls AddPicture, builds a large and a 32-pixel thumb
' when needed, can write comments back into the file, and updates the picture list view. The
' list-view callbacks marshal onto the UI thread and read the instance fields, not the arguments
' passed to InsertOrUpdateItem.
Imports System.IO
Imports System.Drawing
Imports LibBrabeTro
Imports PictureListView
Imports System.Data.SQLite

''' <summary>
''' this class handles calls to clsPPDAta.InsertOrUpdateItem with the right parameter
''' </summary>
''' <remarks></remarks>
Public Class clsInsertOrUpdateItem

#Region "Subs/Functions"
    Private Const ClassName As String = "clsInsertOrUpdateItem"
    ''' <summary>
    ''' With this constructor DBPP stays unset, so it must be assigned before InsertOrUpdateItem
    ''' runs, because every path uses DBPP.ConPP or DBPP.AddPicture.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(DBPP As dsPP)

        Me.DBPP = DBPP
    End Sub

    ''' <summary>
    ''' Thread entry point. Its argument must be an AutoResetEvent, because the Finally block casts
    ''' stateInfo to one and calls Set. All inputs come from the public fields, so they must be
    ''' filled before the thread starts.
    ''' </summary>
    Public Sub InsertOrUpdateItemStart(ByVal stateInfo As Object)

        Try
            ' Result stays as it was when InsertOrUpdateItem throws, because the error is only
            ' handed to HandleError and the assignment is skipped.
            Result = InsertOrUpdateItem(ParentCat, F _
                   , blnUpdate, blnDontInsert, blnKeepPositionOnUpdate, blnKeepPicNameOnUpdate, blnThumbsFast, blnKeepThumbs, blnUpdateExif, blnAddDataItems _
                   , UserComment, Description, Name, LVItem, CategoryOfPictureRow, Position, ftpProps, Dtrans)
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "clsInsertOrUpdateItem.InsertOrUpdateItemStart")
        Finally
            ' The Finally block runs on success and on failure, so a waiting thread is always
            ' released, Parent's active count always drops, and Finished becomes True. Parent must
            ' be set, or this block fails after the event has already been set.
            CType(stateInfo, System.Threading.AutoResetEvent).Set()
            Parent.DECActiveThreadCount()
            _Finished = True
        End Try

    End Sub


    ''' <summary>
    ''' Returns the picture row, or Nothing when the picture could not be read. A local file whose
    ''' extension is in the picture list is opened and measured, and a raw file is read through
    ''' GetImageRawThumb. A missing file is still recorded with sizes of -1. Dtrans and
    ''' CategoryOfPictureRow are ByRef, so a transaction created here is handed back to the caller
    ''' as Nothing after it is disposed.
    ''' </summary>
    Friend Function InsertOrUpdateItem(ParentCat As dsPP.ParentCategoriesRow, F As String _
                                            , Optional ByVal blnUpdate As Boolean = True, Optional ByVal blnDontInsert As Boolean = False _
        , Optional ByVal blnKeepPositionOnUpdate As Boolean = False, Optional ByVal blnKeepPicNameOnUpdate As Boolean = True _
        , Optional ByVal blnThumbsFast As Boolean = True, Optional ByVal blnKeepThumbs As Boolean = False _
        , Optional ByVal blnUpdateExif As Boolean = False, Optional ByVal blnAddDataItems As Boolean = False _
        , Optional ByVal UserComment As String = "", Optional ByVal Description As String = "", Optional ByVal Name As String = "" _
        , Optional ByVal LVItem As System.Windows.Forms.ListViewItem = Nothing, Optional ByRef CategoryOfPictureRow As dsPP.CategoriesOfPicturesRow = Nothing, Optional ByVal Position As Long = 0, Optional ftpProps As clsFTPWebDav.FTPProps = Nothing, Optional ByRef Dtrans As SQLiteTransaction = Nothing) As dsPP.PicturesRow

        Dim RootDaten As dsPP.CategoriesRow
        ClsGlobal.gStatus = "clsInsertOrUpdateItem.InsertOrUpdateItem Start"
        ' RootDaten is the category behind ParentCat. It goes to AddPicture and
        ' InsertDataLVItemCallBack, and it stays Nothing when no parent category is given.
        If Not ParentCat Is Nothing Then
            RootDaten = ParentCat.CategoriesRowByParentCatCat_Cat
            ClsGlobal.gStatus = "clsInsertOrUpdateItem.InsertOrUpdateItem " & RootDaten.Name
        Else
            RootDaten = Nothing
        End If
        Dim NewPic As Boolean
        Dim NewThumb As Boolean
        Dim TransCreatedHere As Boolean = False
        Dim ConOpenedHere As Boolean = False
        Dim Length As Long
        Dim thePic As dsPP.PicturesRow


        ClsGlobal.gStatus = "clsInsertOrUpdateItem.InsertOrUpdateItem Insert File: " & F
        ' AndAlso binds tighter than OrElse. The test therefore reads as (ftpProps given and its
        ' entry is a file) OrElse File.Exists(F), so a local path only needs to exist.
        If ftpProps IsNot Nothing AndAlso ftpProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.File OrElse File.Exists(F) Then
            ' A blank Name falls back to the file name. For example, C:\pics\a.jpg gives a.jpg.
            If Name = "" Then Name = IO.Path.GetFileName(F)
            ' ConOpenedHere is True only when this call opened the connection, so only then is it
            ' closed again at the end.
            If DBPP.ConPP.State = ConnectionState.Closed Then
                DBPP.ConPP.Open()
                ConOpenedHere = True
            End If


            Dim scalImg As System.Drawing.Image = Nothing
            Try
                Dim result As dsPP.PicturesRow
                ' A transaction is created only when the caller passed none. TransCreatedHere then
                ' makes this call the owner of commit, rollback and dispose. A caller's
                ' transaction is left for the caller to finish.
                If Dtrans Is Nothing Then
                    Dtrans = DBPP.ConPP.BeginTransaction()
                    TransCreatedHere = True
                End If
                ' The lowercased extension is searched for inside one concatenated string of
                ' picture extensions. Any other extension goes to the raw branch, or yields no
                ' row.
                If Path.GetExtension(F) <> "" AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm".IndexOf(Path.GetExtension(F).ToLower) <> -1 Then 'only pictures which are listet here are inserted
                    ' Fast path: the thumbnails already exist in the list view's image lists and
                    ' the size is in the item's LVItemProps tag. The image is therefore not
                    ' decoded here, except when it has to be downloaded. It applies only when the
                    ' requested thumb mode matches clsGrafics.ThumbsFast, the item is a plain
                    ' ListViewItem rather than a DataLVItem, and its ImageIndex is above 1.
                    If blnThumbsFast = clsGrafics.ThumbsFast AndAlso LVItem IsNot Nothing AndAlso Not TypeOf LVItem Is clsPictureDataListview.DataLVItem AndAlso LVItem.ImageIndex > 1 AndAlso _lvData IsNot Nothing AndAlso TypeOf LVItem.Tag Is LVItemProps Then
                        'in raw-mode the new imagesizes and creation dates we can get from the ExifData
                        If Exif Is Nothing Then Exif = New clsExif
                        If ftpProps Is Nothing Then
                            Exif.Read(F)
                        Else
                            ' For a remote file the downloaded image is kept in scalImg, so the
                            ' EXIF write below can reuse it instead of opening F.
                            scalImg = clsFTPWebDav.DownloadImage(ftpProps, Length)
                            Exif.Read(scalImg)
                        End If
                        Dim CreationDate, Changed As Date
                        If ftpProps Is Nothing Then
                            Dim fi As New IO.FileInfo(F)
                            Changed = fi.LastWriteTime
                            CreationDate = fi.CreationTime
                            ' Length is used only when LVItemProps.Length is 0. A stored length of
                            ' 0 therefore falls back to the file size measured here.
                            Length = fi.Length ' only for get size
                        Else
                            Changed = ftpProps.extFileInfo.Date
                            CreationDate = ftpProps.extFileInfo.Date
                        End If


                        Dim lvItemProps As LVItemProps = CType(LVItem.Tag, LVItemProps)
                        ' Explicit comments and descriptions win over the EXIF ones. The date
                        ' taken comes from EXIF when DateTimeTaken is present and converts to a
                        ' non-Nothing date. Otherwise the file's creation time, or the remote
                        ' entry's date, is used.
                        result = DBPP.AddPicture(F, If(UserComment = "", Exif.UserComment, UserComment), If(Description = "", Exif.ImageDescription, Description), Name, Changed, If(String.IsNullOrEmpty(Exif.DateTimeTaken) OrElse clsExif.DateTimeTakenToDate(Exif.DateTimeTaken) = Nothing, CreationDate, clsExif.DateTimeTakenToDate(Exif.DateTimeTaken)), lvItemProps.Size.Width, lvItemProps.Size.Height, If(lvItemProps.Length = 0, Length, lvItemProps.Length), 0, blnUpdate, blnDontInsert, blnKeepPositionOnUpdate, blnKeepPicNameOnUpdate, RootDaten, CategoryOfPictureRow, Position, NewPic, NewThumb, Dtrans)
                        If blnUpdateExif Then
                            ' Comments are written into the image only when at least one of the
                            ' two strings is non-empty and the two are not both the KEEP marker (a
                            ' null character followed by **KEEP**). Each string that is empty or
                            ' equals the marker is skipped on its own.
                            If Not String.IsNullOrEmpty(UserComment) OrElse Not String.IsNullOrEmpty(Description) Then
                                If UserComment <> (vbNullChar & "**KEEP**") OrElse Description <> (vbNullChar & "**KEEP**") Then
                                    Dim stream As FileStream = Nothing
                                    Try
                                        If scalImg Is Nothing Then
                                            ' FileShare.ReadWrite lets the file be opened while
                                            ' other handles are open on it. The stream stays open
                                            ' until SaveImgProperties has run, because it is
                                            ' handed to that call along with the image.
                                            stream = New FileStream(F, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                            scalImg = System.Drawing.Image.FromStream(stream)
                                        End If
                                        If Not String.IsNullOrEmpty(UserComment) AndAlso UserComment <> (vbNullChar & "**KEEP**") Then
                                            Exif.ClassSetProperty(scalImg, &H9286, Exif.ClassGetBytes(UserComment), clsExif.ExifDataType.AsciiString)
                                        End If
                                        If Not String.IsNullOrEmpty(Description) AndAlso Description <> (vbNullChar & "**KEEP**") Then
                                            Exif.ClassSetProperty(scalImg, &H10E, Exif.ClassGetBytes(Description), clsExif.ExifDataType.AsciiString)
                                        End If
                                        clsGrafics.SaveImgProperties(scalImg, F, stream, LVItem)
                                    Catch ex As Exception
                                        Throw ex
                                    Finally
                                        If stream IsNot Nothing Then
                                            stream.Close()
                                            stream.Dispose()
                                        End If
                                        ' scalImg is disposed here but not set to Nothing, so the
                                        ' outer Finally block disposes the same object a second
                                        ' time.
                                        If scalImg IsNot Nothing Then scalImg.Dispose()
                                    End Try
                                End If
                            End If
                        End If

                        ' A thumb is rebuilt when no stored thumb of ThumbSize exists, or when the
                        ' stored one is a fast thumb and a full-quality thumb is now wanted. For
                        ' example, a fast thumb with blnThumbsFast False sets NewThumb to True.
                        ' blnKeepThumbs suppresses this check, but not a NewThumb that is already
                        ' True after AddPicture.
                        If Not blnKeepThumbs AndAlso Not NewThumb Then
                            Dim thumb = DBPP.GetThumbRow(result, clsGrafics.ThumbSize)
                            If thumb IsNot Nothing Then
                                If thumb.ThumbsFast AndAlso Not blnThumbsFast Then NewThumb = True
                            Else
                                NewThumb = True
                            End If
                        End If
                        If NewThumb Then
                            If Not result Is Nothing Then
                                ' Both thumbs are copied from the list view's image lists at the
                                ' item's ImageIndex: the large list for the ThumbSize row and the
                                ' small list for the second row. No image is rescaled on this
                                ' path.
                                Dim tn = DBPP.AddThumb(result, _lvData.LargeImageList.Images(LVItem.ImageIndex), Not NewPic, Not NewPic, clsGrafics.ThumbsFast, Dtrans)
                                tn = DBPP.AddThumb(result, _lvData.SmallImageList.Images(LVItem.ImageIndex), True, Not NewPic, clsGrafics.ThumbsFast, Dtrans)
                            End If
                        End If
                    Else
                        ' Errors in this slow path are logged and turn the result into Nothing.
                        ' They never reach the outer Catch, so the transaction is still committed.
                        Try
                            Dim stream As FileStream = Nothing
                            Try
                                If ftpProps Is Nothing Then
                                    stream = New FileStream(F, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                    scalImg = System.Drawing.Image.FromStream(stream)
                                    ' For local files the length is the byte length of the opened
                                    ' stream.
                                    Length = stream.Length
                                Else
                                    scalImg = clsFTPWebDav.DownloadImage(ftpProps, Length)
                                End If

                                If Exif Is Nothing Then Exif = New clsExif
                                Exif.Read(scalImg)
                                Dim CreationDate, Changed As Date
                                If ftpProps Is Nothing Then
                                    Dim fi As New IO.FileInfo(F)
                                    Changed = fi.LastWriteTime
                                    CreationDate = fi.CreationTime
                                Else
                                    Changed = ftpProps.extFileInfo.Date
                                    CreationDate = ftpProps.extFileInfo.Date
                                End If

                                result = DBPP.AddPicture(F, If(UserComment = "", Exif.UserComment, UserComment), If(Description = "", Exif.ImageDescription, Description), Name, Changed, If(String.IsNullOrEmpty(Exif.DateTimeTaken) OrElse clsExif.DateTimeTakenToDate(Exif.DateTimeTaken) = Nothing, CreationDate, clsExif.DateTimeTakenToDate(Exif.DateTimeTaken)), scalImg.Width, scalImg.Height, Length, 0, blnUpdate, blnDontInsert, blnKeepPositionOnUpdate, blnKeepPicNameOnUpdate, RootDaten, CategoryOfPictureRow, Position, NewPic, NewThumb, Dtrans)
                                ' A row that AddPicture returned as deleted or detached gets no
                                ' thumbs and no list-view update. The EXIF write below still runs.
                                If result IsNot Nothing AndAlso result.RowState <> DataRowState.Deleted AndAlso result.RowState <> DataRowState.Detached Then
                                    If Not blnKeepThumbs AndAlso Not NewThumb Then
                                        Dim thumb = DBPP.GetThumbRow(result, clsGrafics.ThumbSize)
                                        If thumb IsNot Nothing Then
                                            If thumb.ThumbsFast AndAlso Not blnThumbsFast Then NewThumb = True
                                        Else
                                            NewThumb = True
                                        End If
                                    End If
                                    If NewThumb Then
                                        Dim Thumb As System.Drawing.Image = Nothing
                                        Try
                                            If blnThumbsFast Then
                                                ' GetThumb and GetThumbFastFromImg take the image
                                                ' ByRef. When scalImg is already ThumbSize square,
                                                ' GetThumbFastFromImg puts a copy into scalImg and
                                                ' returns that same copy, and GetThumb returns
                                                ' scalImg itself.
                                                Thumb = GetThumbFastFromImg(clsGrafics.ThumbSize, scalImg)
                                            Else
                                                Thumb = GetThumb(clsGrafics.ThumbSize, scalImg)
                                            End If
                                            Dim tn = DBPP.AddThumb(result, Thumb, Not NewPic, Not NewPic, blnThumbsFast, Dtrans)
                                            If blnThumbsFast Then
                                                ' The 32-pixel thumb is scaled from the large thumb,
                                                ' not from the full image, so it is built with the
                                                ' same method as the large one.
                                                Using Thumb32 As System.Drawing.Image = GetThumbFastFromImg(32, Thumb)
                                                    tn = DBPP.AddThumb(result, Thumb32, True, Not NewPic, blnThumbsFast, Dtrans)
                                                End Using
                                            Else
                                                Using Thumb32 As System.Drawing.Image = GetThumb(32, Thumb)
                                                    tn = DBPP.AddThumb(result, Thumb32, True, Not NewPic, blnThumbsFast, Dtrans)
                                                End Using
                                            End If
                                        Finally
                                            ' Thumb can be the very object held in scalImg (see
                                            ' above). Disposing it here would leave scalImg
                                            ' unusable for the EXIF write that follows, so that
                                            ' case is left to the Finally block further down.
                                            If Thumb IsNot Nothing AndAlso Thumb IsNot scalImg Then
                                                Thumb.Dispose()
                                                Thumb = Nothing
                                            End If
                                        End Try
                                    End If
                                    'Picture is being inserted initialy with thumbindex from lvItem if available
                                    'so we must set this to -1 to get their thumb from dsPP
                                    If LVItem IsNot Nothing AndAlso TypeOf LVItem Is clsPictureDataListview.DataLVItem Then
                                        Dim dataItem As clsPictureDataListview.DataLVItem = CType(LVItem, clsPictureDataListview.DataLVItem)
                                        If Not blnKeepThumbs Then
                                            If NewThumb Then
                                                _lvData.SetLVItemImageIndex(LVItem, -1)
                                                _lvData.OnScrollFinished(False)
                                            End If
                                        End If
                                        ' The DataLVItem is pointed at the new or updated rows
                                        ' before UpdateFromPictureRow refreshes its shown values
                                        ' from them.
                                        If Not result Is Nothing Then dataItem.PictureRow = result
                                        If Not CategoryOfPictureRow Is Nothing Then dataItem.CatOPicsRow = CategoryOfPictureRow
                                        dataItem.UpdateFromPictureRow()
                                        dataItem = Nothing
                                    End If
                                End If

                                ' Same rules as the EXIF write in the fast path, but reusing the
                                ' image already decoded here. For local files the still-open
                                ' stream is passed on.
                                If blnUpdateExif Then
                                    If Not String.IsNullOrEmpty(UserComment) OrElse Not String.IsNullOrEmpty(Description) Then
                                        If UserComment <> (vbNullChar & "**KEEP**") OrElse Description <> (vbNullChar & "**KEEP**") Then
                                            If Not String.IsNullOrEmpty(UserComment) AndAlso UserComment <> (vbNullChar & "**KEEP**") Then
                                                Exif.ClassSetProperty(scalImg, &H9286, Exif.ClassGetBytes(UserComment), clsExif.ExifDataType.AsciiString)
                                            End If
                                            If Not String.IsNullOrEmpty(Description) AndAlso Description <> (vbNullChar & "**KEEP**") Then
                                                Exif.ClassSetProperty(scalImg, &H10E, Exif.ClassGetBytes(Description), clsExif.ExifDataType.AsciiString)
                                            End If
                                            clsGrafics.SaveImgProperties(scalImg, F, stream, LVItem)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Throw ex
                            Finally
                                ' The image is disposed before the stream it was read from. The
                                ' order matters because Image.FromStream needs its stream for the
                                ' image's whole lifetime.
                                If scalImg IsNot Nothing Then scalImg.Dispose()
                                If stream IsNot Nothing Then
                                    stream.Close()
                                    stream.Dispose()
                                End If
                            End Try
                        Catch ex As Exception
                            Try
                                ' Logging failures are swallowed, so a broken log cannot hide the
                                ' original error or stop the transaction from being committed.
                                ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, F)
                            Catch
                            End Try
                            result = Nothing
                        End Try
                    End If
                Else
                    ' Raw files are handled only when the list view shows raw images and the
                    ' extension equals its RawExtension. Any other unlisted extension yields
                    ' Nothing.
                    If _lvData IsNot Nothing AndAlso _lvData.ShowRaw AndAlso Path.GetExtension(F).ToLower = _lvData.RawExtension Then
                        Dim tmpPath As String = ""
                        ' Width and height are stored as 0 on this path. The image from
                        ' GetImageRawThumb only supplies EXIF data and is the source for the
                        ' thumbs.
                        Using b As System.Drawing.Image = GetImageRawThumb(F, tmpPath)


                            'in raw-mode the new imagesizes and creation dates we can get from the ExifData
                            If Exif Is Nothing Then Exif = New clsExif
                            Exif.Read(b)
                            Dim fi As New IO.FileInfo(F)

                            result = DBPP.AddPicture(F, If(UserComment = "", Exif.UserComment, UserComment), If(Description = "", Exif.ImageDescription, Description), Name, fi.LastWriteTime, If(String.IsNullOrEmpty(Exif.DateTimeTaken) OrElse clsExif.DateTimeTakenToDate(Exif.DateTimeTaken) = Nothing, fi.CreationTime, clsExif.DateTimeTakenToDate(Exif.DateTimeTaken)), 0, 0, fi.Length, 0, blnUpdate, blnDontInsert, blnKeepPositionOnUpdate, blnKeepPicNameOnUpdate, RootDaten, CategoryOfPictureRow, Position, NewPic, NewThumb, Dtrans)

                            If Not result Is Nothing Then

                                If Not blnKeepThumbs AndAlso Not NewThumb Then
                                    Dim thumb = DBPP.GetThumbRow(result, clsGrafics.ThumbSize)
                                    If thumb IsNot Nothing Then
                                        If thumb.ThumbsFast AndAlso Not blnThumbsFast Then NewThumb = True
                                    Else
                                        NewThumb = True
                                    End If
                                End If
                                If NewThumb Then
                                    Dim Thumb As Image = Nothing
                                    If NewThumb Then
                                        If Not blnThumbsFast Then
                                            ' In the full-quality branch the large thumb is drawn
                                            ' from the raw preview, and the 32-pixel thumb is
                                            ' drawn from that large thumb.
                                            Thumb = GetThumb(clsGrafics.ThumbSize, b)
                                            Dim Thumb32 As Image = GetThumb(32, Thumb)
                                            Dim tn = DBPP.AddThumb(result, Thumb, Not NewPic, Not NewPic, blnThumbsFast, Dtrans)
                                            tn = DBPP.AddThumb(result, Thumb32, True, Not NewPic, blnThumbsFast, Dtrans)
                                            If Thumb32 IsNot Nothing Then Thumb32.Dispose()
                                        Else
                                            Thumb = GetThumbFastFromImg(clsGrafics.ThumbSize, b)
                                            Dim Thumb32 As Image = GetThumbFastFromImg(32, Thumb)
                                            Dim tn = DBPP.AddThumb(result, Thumb, Not NewPic, Not NewPic, blnThumbsFast, Dtrans)
                                            tn = DBPP.AddThumb(result, Thumb32, True, Not NewPic, blnThumbsFast, Dtrans)
                                            If Thumb32 IsNot Nothing Then Thumb32.Dispose()
                                        End If
                                        ' Thumb may be the same object as b when the preview is
                                        ' already ThumbSize square. In that case the Using block
                                        ' disposes it a second time.
                                        If Thumb IsNot Nothing Then Thumb.Dispose()
                                    End If
                                End If
                                If LVItem IsNot Nothing AndAlso TypeOf LVItem Is clsPictureDataListview.DataLVItem Then
                                    Dim dataItem As clsPictureDataListview.DataLVItem = CType(LVItem, clsPictureDataListview.DataLVItem)
                                    If Not blnKeepThumbs Then
                                        If NewThumb Then
                                            _lvData.SetLVItemImageIndex(LVItem, -1)
                                            _lvData.OnScrollFinished(False)
                                        End If
                                    End If
                                    ' Unlike the slow path, the row and the category link are
                                    ' assigned even when they are Nothing.
                                    dataItem.PictureRow = result
                                    dataItem.CatOPicsRow = CategoryOfPictureRow
                                    dataItem.UpdateFromPictureRow()
                                    dataItem = Nothing
                                End If
                            End If

                        End Using
                    Else
                        result = Nothing
                    End If
                End If
                ' The list-view insert runs before Commit. A commit that fails afterwards
                ' therefore goes to the rollback in the Catch block, while the item is already in
                ' the view.
                If Not _lvData Is Nothing Then InsertDataLVItemCallBack(RootDaten, result)
                If TransCreatedHere Then Dtrans.Commit()

                thePic = result
            Catch ex As Exception
                ' Only a transaction created here is rolled back. A caller's transaction stays
                ' open, and the wrapped exception tells the caller to decide what to do with it.
                If TransCreatedHere Then Dtrans.Rollback()
                Throw New ApplicationException("Error in clsInsertOrUpdateItem.InsertOrUpdateItem", ex)
            Finally
                If TransCreatedHere Then
                    Dtrans.Dispose()
                    ' Dtrans is ByRef. Setting it to Nothing hands the caller back an empty
                    ' variable instead of a disposed transaction.
                    Dtrans = Nothing
                End If
                If ConOpenedHere Then DBPP.ConPP.Close()
                If scalImg IsNot Nothing Then scalImg.Dispose()
            End Try
        Else
            ' For a file that does not exist, a row is still written: no dates, width, height and
            ' length of -1, and EXIF text only if an earlier call on this instance left Exif
            ' filled. No connection or transaction is opened here, so only the caller's Dtrans, if
            ' any, is used.
            thePic = DBPP.AddPicture(F, If(UserComment = "" AndAlso Not Exif Is Nothing, Exif.UserComment, UserComment), If(Description = "" AndAlso Not Exif Is Nothing, Exif.ImageDescription, Description), Name, Nothing, Nothing, -1, -1, -1, 0, blnUpdate, blnDontInsert, blnKeepPositionOnUpdate, blnKeepPicNameOnUpdate, RootDaten, CategoryOfPictureRow, Position, NewPic, NewThumb, Dtrans)
        End If


        ' AddDataItemCallBack reads RootCat and CategoryOfPictureRow from the fields, so those
        ' must match the call's arguments for the item to be added.
        If blnAddDataItems AndAlso Not _lvData Is Nothing Then
            AddDataItemCallBack(thePic)
        End If

        Return thePic
    End Function
    Delegate Sub DInsertDataLVItemCallBack(Cat As dsPP.CategoriesRow, pic As dsPP.PicturesRow)
    ''' <summary>
    ''' Adds the picture to the list view only when the field ParentCat is set, the category equals
    ''' the one the view shows, and both the picture and the field CategoryOfPictureRow exist.
    ''' Called off the UI thread, it reinvokes itself through Invoke with the same arguments, so the
    ''' checks run again there.
    ''' </summary>
    Private Sub InsertDataLVItemCallBack(Cat As dsPP.CategoriesRow, pic As dsPP.PicturesRow)

        If ParentCat IsNot Nothing Then
            If Cat Is _lvData.Category Then
                If pic IsNot Nothing AndAlso CategoryOfPictureRow IsNot Nothing Then
                    If _lvData.InvokeRequired Then
                        _lvData.Invoke(New DInsertDataLVItemCallBack(AddressOf InsertDataLVItemCallBack), New Object() {Cat, pic})
                    Else
                        ' DataItems is keyed by file path, so a picture already in the view is not
                        ' inserted a second time.
                        If Not _lvData.DataItems.ContainsKey(pic.File) Then
                            _lvData.InsertDataLVItem(pic, CategoryOfPictureRow, ParentCat, False, True, False, Nothing, Nothing, Nothing)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Delegate Sub DAddDataItemCallBack(pic As dsPP.PicturesRow)
    ''' <summary>
    ''' Marshals to the list view's thread first, then adds the data item keyed by pic.Name. This
    ''' happens only when RootCat is the category the view currently shows and both rows exist.
    ''' </summary>
    Private Sub AddDataItemCallBack(pic As dsPP.PicturesRow)
        If _lvData.InvokeRequired Then
            _lvData.Invoke(New DAddDataItemCallBack(AddressOf AddDataItemCallBack), New Object() {pic})
        Else

            If RootCat Is _lvData.Category Then
                If pic IsNot Nothing AndAlso CategoryOfPictureRow IsNot Nothing Then
                    _lvData.DataItems.AddDataItem(pic.Name, pic, CategoryOfPictureRow)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns img itself when it is already size square. Otherwise it returns a new square bitmap
    ''' with the image scaled to fit and centred. For example, 400x300 into 100 gives faktor 1.333
    ''' and a 100x75 area at (0, 12), because CInt rounds 12.5 to the even 12. A 300x400 image gives
    ''' 75x100 at (12, 0).
    ''' </summary>
    Private Function GetThumb(ByVal size As Integer, ByRef img As System.Drawing.Image) As System.Drawing.Image
        Dim Thumb As Bitmap
        ClsGlobal.gStatus = "clsInsertOrUpdateItem.GetThumb Start"
        If img.Size = New Size(size, size) Then Return img
        Dim Format As Imaging.PixelFormat
        ' Indexed formats are replaced by 32bppArgb because GDI+ cannot create a Graphics object
        ' on an indexed-pixel bitmap. The enum name is tested for the word indexed instead of
        ' listing each format.
        If System.Enum.GetName(img.PixelFormat.GetType(), img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            Format = System.Drawing.Imaging.PixelFormat.Format32bppArgb
        Else
            Format = img.PixelFormat
        End If
        Thumb = New Bitmap(size, size, Format)
        Dim g As Graphics = Graphics.FromImage(Thumb)
        Dim yThumb As Integer, xThumb As Integer
        Dim faktor As Double = img.Width / img.Height
        If faktor > 1 Then
            xThumb = size
            yThumb = CInt(size / faktor)
        Else
            xThumb = CInt(size * faktor)
            yThumb = size
        End If
        g.DrawImage(img, CInt((size - xThumb) / 2), CInt((size - yThumb) / 2), xThumb, yThumb)
        g.Dispose()
        Return Thumb
    End Function
    ''' <summary>
    ''' Same centring as GetThumb, but the scaled picture comes from Image.GetThumbnailImage, which
    ''' can use an embedded thumbnail. When img is already Size square, a copy is put into the ByRef
    ''' argument and returned, so the caller's variable and the result are the same new bitmap. A
    ''' Nothing image is returned unchanged, and a zero-sized one gives Nothing.
    ''' </summary>
    Private Function GetThumbFastFromImg(ByVal Size As Integer, ByRef img As System.Drawing.Image) As System.Drawing.Image
        ClsGlobal.gStatus = "clsInsertOrUpdateItem.GetThumbFastFromImg Start"
        Dim Thumb As Bitmap
        Try
            If img Is Nothing OrElse img.Size = New Size(Size, Size) Then
                If img IsNot Nothing Then img = New Bitmap(img)
                Return img
            End If

            If img.Width = 0 OrElse img.Height = 0 Then Return Nothing
        Catch ex As Exception
            ClsGlobal.gStatus = "clsInsertOrUpdateItem.GetThumbFastFromImg Invalid Picture!"
            clsErrorHandling.HandleError(ex, "clsInsertOrUpdateItem.GetThumbFastFromImg")
        End Try
        Dim Format As Imaging.PixelFormat
        If System.Enum.GetName(img.PixelFormat.GetType(), img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            Format = System.Drawing.Imaging.PixelFormat.Format32bppArgb
        Else
            Format = img.PixelFormat
        End If
        ClsGlobal.gStatus = "clsInsertOrUpdateItem.GetThumbFastFromImg Resizing Image"

        Thumb = New Bitmap(Size, Size, Format)

        Try
            Using g As Graphics = Graphics.FromImage(Thumb)
                Dim yThumb As Integer, xThumb As Integer
                Dim faktor As Double = img.Width / img.Height
                Dim scaledImage As Image
                Dim Callback As Image.GetThumbnailImageAbort = Nothing
                Dim statea As IntPtr = Nothing
                If faktor > 1 Then
                    xThumb = Size
                    yThumb = CInt(Size / faktor)
                    ' No abort callback is passed (Nothing with a zero pointer), as
                    ' GetThumbnailImage accepts.
                    scaledImage = img.GetThumbnailImage(Size, CInt(Size / faktor), Callback, statea)
                Else
                    xThumb = CInt(Size * faktor)
                    yThumb = Size
                    scaledImage = img.GetThumbnailImage(CInt(Size * faktor), Size, Callback, statea)
                End If
                g.DrawImage(scaledImage, CInt((Size - xThumb) / 2), CInt((Size - yThumb) / 2), xThumb, yThumb)
                scaledImage.Dispose()
            End Using
            Return Thumb

        Catch ex2 As OutOfMemoryException
            Debug.Print("Size" & Size & "!" & ex2.Message)
            Return Thumb
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "clsInsertOrUpdateItem.GetThumbFastFromImg")
            Return Thumb
        End Try
    End Function
    ''' <summary>
    ''' The raw reader is disposed when the method returns. ptmpPath is passed through ByRef to
    ''' GetImageRawThumb together with clsGrafics.ThumbSize.
    ''' </summary>
    Private Function GetImageRawThumb(ByVal F As String, ByRef ptmpPath As String) As Image
        ClsGlobal.gStatus = "clsInsertOrUpdateItem.GetImageRawThumb Start"
        Using tGIT As New clsGrafics.clsGetImgThumbRaw
            Return tGIT.GetImageRawThumb(F, ptmpPath, clsGrafics.ThumbSize)
        End Using
    End Function

#End Region
#Region "Properties"
    ''' <summary>
    ''' The picture list view. When it is Nothing, no thumbs come from image lists, no raw files are
    ''' read and no list-view callbacks run.
    ''' </summary>
    Private _lvData As clsPictureDataListview   'in thread also containing viewable subitems
    ''' <summary>
    ''' Its DECActiveThreadCount is called once by each InsertOrUpdateItemStart run.
    ''' </summary>
    Public Parent As clsThreadInsertOrUpdateItem
    ''' <summary>
    ''' Shared by the calls on this instance and created on first use. The missing-file path falls
    ''' back to whatever it last read.
    ''' </summary>
    Public Exif As clsExif
    Public DBPP As dsPP
    ''' <summary>
    ''' Besides being the thread's argument, InsertDataLVItemCallBack reads this field directly, so
    ''' it must be set even when InsertOrUpdateItem is called directly.
    ''' </summary>
    Public ParentCat As dsPP.ParentCategoriesRow
    Public F As String
    Public blnUpdate As Boolean = True
    Public blnDontInsert As Boolean = False
    Public blnKeepPositionOnUpdate As Boolean = False
    Public blnKeepPicNameOnUpdate As Boolean = True
    Public blnThumbsFast As Boolean = True
    Public blnKeepThumbs As Boolean = False
    Public blnUpdateExif As Boolean = False
    Public blnAddDataItems As Boolean = False
    Public UserComment As String = ""
    Public Description As String = ""
    Public Name As String = ""
    Public LVItem As System.Windows.Forms.ListViewItem = Nothing
    ''' <summary>
    ''' InsertDataLVItemCallBack and AddDataItemCallBack read this field, not the ByRef argument of
    ''' InsertOrUpdateItem.
    ''' </summary>
    Public CategoryOfPictureRow As dsPP.CategoriesOfPicturesRow = Nothing
    Public Position As Long = 0
    ''' <summary>
    ''' When left Nothing, each run opens, commits and disposes its own transaction. When set, the
    ''' caller owns commit and rollback.
    ''' </summary>
    Public Dtrans As System.Data.SQLite.SQLiteTransaction = Nothing
    ''' <summary>
    ''' Used only by AddDataItemCallBack, to compare against the category the list view shows.
    ''' </summary>
    Public RootCat As dsPP.CategoriesRow
    ''' <summary>
    ''' The row returned by the last InsertOrUpdateItemStart run. It stays unchanged when that run
    ''' throws.
    ''' </summary>
    Public Result As dsPP.PicturesRow
    Public ftpProps As clsFTPWebDav.FTPProps
    Public Property LVData As clsPictureDataListview
        Get
            Return _lvData
        End Get
        Set(value As clsPictureDataListview)
            _lvData = value
        End Set
    End Property

    ''' <summary>
    ''' Set in InsertOrUpdateItemStart's Finally block, after the wait handle has been signalled and
    ''' the parent count lowered.
    ''' </summary>
    Private _Finished As Boolean

    Public Property Finished As Boolean
        Get
            Return _Finished
        End Get
        Set(value As Boolean)
            _Finished = value
        End Set
    End Property
#End Region

End Class
