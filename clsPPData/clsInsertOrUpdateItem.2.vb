' Adds or updates one picture file's row in the picture dataset, reads its EXIF data, builds or
' reuses thumbnails, optionally writes the comment and description back into the file, and updates
' the attached picture list view. A worker fills the public fields and queues
' InsertOrUpdateItemStart, which passes those fields to InsertOrUpdateItem and then signals the
' caller and its parent thread counter. InsertOrUpdateItem picks one of three paths: reuse a
' thumbnail the list already shows, decode the local or FTP image, or handle a raw file through
' the raw thumbnail helper. Database work runs inside a transaction, which the method opens itself
' unless the caller supplies one. List view changes are marshalled to the UI thread by the two
' callback methods, which read this instance's fields rather than the method's parameters.
Imports System.Threading
Imports LibBrabeTro
Imports System.Data.SQLite
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Public Class clsInsertOrUpdateItem
    Private Const ClassName As String = "clsInsertOrUpdateItem"

#Region "Members"
    ''' <summary>
    ''' Set to True only in the Finally of InsertOrUpdateItemStart, after the wait handle has been
    ''' signalled and the parent's count decremented.
    ''' </summary>
    Private _Finished As Boolean
    ''' <summary>
    ''' List view that supplies existing thumbnails, the shown category and the data item
    ''' collection. When Nothing, the fast thumbnail path, the raw path and both list callbacks are
    ''' skipped.
    ''' </summary>
    Private _lvData As clsPictureDataListview
#End Region

#Region "Properties"
#Region "Declarations"
    ''' <summary>
    ''' InsertOrUpdateItemStart decrements this object's active thread count when it finishes, so it
    ''' must be set before the item is queued.
    ''' </summary>
    Public Parent As clsThreadInsertOrUpdateItem
    ''' <summary>
    ''' Reused across calls and created on first use. The branch for a missing file reads its
    ''' UserComment and ImageDescription only when it is not Nothing.
    ''' </summary>
    Public Exif As clsExif
    Public DBPP As dsPP
    Public ParentCat As dsPP.ParentCategoriesRow
    ''' <summary>
    ''' Path of the file to add or update. Its extension picks the image, raw or skip branch.
    ''' </summary>
    Public F As String
    ''' <summary>
    ''' Each field from here to Dtrans is passed unchanged to InsertOrUpdateItem by
    ''' InsertOrUpdateItemStart, so they must be filled before the item is queued.
    ''' </summary>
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
    Public LVItem As ListViewItem = Nothing
    ''' <summary>
    ''' Passed ByRef from InsertOrUpdateItemStart, so a row that AddPicture hands back through it
    ''' lands here. Both list callbacks read this field, not the method parameter.
    ''' </summary>
    Public CategoryOfPictureRow As dsPP.CategoriesOfPicturesRow = Nothing
    Public Position As Long = 0
    ''' <summary>
    ''' When Nothing, InsertOrUpdateItem opens its own transaction, then commits or rolls it back
    ''' and, through ByRef, resets this field to Nothing. A transaction the caller supplies is
    ''' neither committed nor disposed here.
    ''' </summary>
    Public Dtrans As SQLiteTransaction = Nothing
    ''' <summary>
    ''' AddDataItemCallBack adds a data item only while this is the category the list view currently
    ''' shows.
    ''' </summary>
    Public RootCat As dsPP.CategoriesRow
    ''' <summary>
    ''' Set by InsertOrUpdateItemStart from the method's return value. It stays as it was when the
    ''' method throws.
    ''' </summary>
    Public Result As dsPP.PicturesRow
    Public ftpProps As clsFTPWebDav.FTPProps

#End Region
#Region "PropertiesImplementation"
    Public Property LVData() As clsPictureDataListview
        Get
            Return _lvData
        End Get
        Set(ByVal value As clsPictureDataListview)
            _lvData = value
        End Set
    End Property

    Public Property Finished() As Boolean
        Get
            Return _Finished
        End Get
        Set(ByVal value As Boolean)
            _Finished = value
        End Set
    End Property

    ''' <summary>
    ''' Signature fits a thread-pool work item: stateInfo must be an AutoResetEvent, otherwise the
    ''' cast in Finally throws. Errors are passed to the error handler, and the event, the parent
    ''' counter and Finished are still updated in Finally, so a waiting caller is released even
    ''' after a failure.
    ''' </summary>
    Public Sub InsertOrUpdateItemStart(ByVal stateInfo As Object)
        Try
            ''Insert or Update File with Thumbs
            Result = InsertOrUpdateItem(ParentCat, F, blnUpdate, blnDontInsert, _
                                        blnKeepPositionOnUpdate, blnKeepPicNameOnUpdate, blnThumbsFast, blnKeepThumbs, blnUpdateExif, blnAddDataItems, _
                                        UserComment, Description, Name, LVItem, CategoryOfPictureRow, Position, ftpProps, Dtrans)
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, ClassName & ".InsertOrUpdateItemStart")
        Finally
            'Signal the caller to let it know we're done.
            CType(stateInfo, AutoResetEvent).Set()
            Parent.DECActiveThreadCount()
            Me._Finished = True
        End Try
    End Sub

    ''' <summary>
    ''' Returns the picture row written, or Nothing when the image can't be read, the extension is
    ''' not handled or no row is produced. Image files are added with their size, dates and EXIF
    ''' text. When the file does not exist locally and ftpProps is not a directory entry, the
    ''' existing row is updated with placeholder values. Errors inside the database block roll back
    ''' a transaction opened here and are rethrown wrapped in an ApplicationException.
    ''' </summary>
    Friend Function InsertOrUpdateItem(ByVal ParentCat As dsPP.ParentCategoriesRow, ByVal F As String, _
                  Optional ByVal blnUpdate As Boolean = True, Optional ByVal blnDontInsert As Boolean = False, _
                  Optional ByVal blnKeepPositionOnUpdate As Boolean = False, Optional ByVal blnKeepPicNameOnUpdate As Boolean = True, _
                  Optional ByVal blnThumbsFast As Boolean = True, Optional ByVal blnKeepThumbs As Boolean = False, _
                  Optional ByVal blnUpdateExif As Boolean = False, Optional ByVal blnAddDataItems As Boolean = False, _
                  Optional ByVal UserComment As String = "", Optional ByVal Description As String = "", _
                  Optional ByVal Name As String = "", Optional ByVal LVItem As ListViewItem = Nothing, _
                  Optional ByRef CategoryOfPictureRow As dsPP.CategoriesOfPicturesRow = Nothing, _
                  Optional ByVal Position As Long = 0, Optional ByVal ftpProps As LibBrabeTro.clsFTPWebDav.FTPProps = Nothing, _
                  Optional ByRef Dtrans As SQLiteTransaction = Nothing) As dsPP.PicturesRow

        Dim Thumb As dsPP.ThumbsRow
        ' True means new thumbnails are stored. It starts False, and after AddPicture it is forced
        ' True when no thumbnail exists yet or when a fast thumbnail must become a full-quality
        ' one.
        Dim RemoveOldThumbs As Boolean
        Dim CatLastOp As dsPP.CategoriesRow
        Dim Img As Image = Nothing
        Dim Result As dsPP.PicturesRow
        Dim ftpSize As Long
        Dim CatOPicRowDeleted As Boolean
        ' Records whether this call opened the transaction, so only that transaction is committed,
        ' rolled back and disposed here.
        Dim BeginTransaction As Boolean
        ' Records whether this call opened the connection, so a connection the caller opened is
        ' left open.
        Dim OpenedNow As Boolean

        gStatus = ClassName & ".InsertOrUpdateItem Start"

        If ParentCat IsNot Nothing Then
            ' The category reached through the parent category row is both the target for
            ' AddPicture and the category matched against the list view in
            ' InsertDataLVItemCallBack.
            CatLastOp = ParentCat.CategoriesRowByParentCatCat_Cat
            gStatus = ClassName & ".InsertOrUpdateItem " & CatLastOp.Name
        Else
            CatLastOp = Nothing
        End If
        gStatus = ClassName & ".InsertOrUpdateItem Insert File: " & F
        ' An FTP entry whose type is directory counts as present, like a local file that exists.
        ' Anything else goes to the update-only branch at the end.
        If (ftpProps IsNot Nothing AndAlso ftpProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.directory) OrElse _
                     File.Exists(F) Then
            ' An empty name defaults to the file name with its extension, for example "photo.jpg"
            ' for "C:\pics\photo.jpg".
            If Name = "" Then Name = Path.GetFileName(F)

            ' The connection is opened here only when closed, and OpenedNow makes the Finally
            ' close just what this call opened.
            If DBPP.ConPP.State = ConnectionState.Closed Then DBPP.ConPP.Open() : OpenedNow = True
            Try
                Dim DateFileInfo As DateTime
                Dim FileInfo As FileInfo
                Dim FileDate As DateTime
                Dim LenFile As Long
                Dim props As LVItemProps

                'open transaction
                If Dtrans Is Nothing Then Dtrans = DBPP.ConPP.BeginTransaction() : BeginTransaction = True

                'Insert File row
                If Path.GetExtension(F) <> "" AndAlso (".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm").IndexOf(Path.GetExtension(F).ToLower) <> -1 Then

                    ' Fast path taken only when the requested thumbnail mode matches the global
                    ' mode, and the caller's plain (non-data) list item already has an image index
                    ' above 1 and LVItemProps in its Tag. The list's existing images become the
                    ' thumbnails, and width, height and length come from those props, so the full
                    ' image is not decoded.
                    If blnThumbsFast = clsGrafics.ThumbsFast AndAlso Not LVItem Is Nothing AndAlso Not TypeOf LVItem Is clsPictureDataListview.DataLVItem AndAlso LVItem.ImageIndex > 1 AndAlso _lvData IsNot Nothing AndAlso TypeOf LVItem.Tag Is LVItemProps Then
                        'quick method because already a thumb is available

                        If Exif Is Nothing Then Exif = New clsExif
                        If ftpProps Is Nothing Then
                            Exif.Read(F)
                        Else
                            ' For FTP the image has to be downloaded to read EXIF. LenFile only
                            ' gets a value from this call, since the FileInfo branch below is
                            ' skipped.
                            Img = clsFTPWebDav.DownloadImage(ftpProps, LenFile)
                            Exif.Read(Img)
                        End If

                        If ftpProps Is Nothing Then
                            FileInfo = New FileInfo(F)
                            FileDate = FileInfo.LastWriteTime
                            DateFileInfo = FileInfo.CreationTime
                            LenFile = FileInfo.Length
                        Else
                            FileDate = ftpProps.extFileInfo.Date
                            DateFileInfo = ftpProps.extFileInfo.Date
                        End If

                        props = CType(LVItem.Tag, LVItemProps)

                        ' The given comment and description take precedence, and empty strings
                        ' fall back to the EXIF values. The date taken is the parsed EXIF date, or
                        ' the creation time when the EXIF string is empty or does not parse. A
                        ' stored length of 0 in the props falls back to the measured file length.
                        Result = DBPP.AddPicture(F, _
                                    If(UserComment = "", Exif.UserComment, UserComment), _
                                    If(Description = "", Exif.ImageDescription, Description), _
                                    Name, _
                                    FileDate, _
                                    If(String.IsNullOrEmpty(Exif.DateTimeTaken) OrElse Exif.DateTimeTakenToDate(Exif.DateTimeTaken) = Nothing, DateFileInfo, Exif.DateTimeTakenToDate(Exif.DateTimeTaken)), _
                                    props.Size.Width, _
                                    props.Size.Height, _
                                    If(props.Length = 0, LenFile, props.Length), _
                                    0, _
                                    blnUpdate, blnDontInsert, blnKeepPositionOnUpdate, blnKeepPicNameOnUpdate, _
                                    CatLastOp, _
                                    CategoryOfPictureRow, Position, CatOPicRowDeleted, RemoveOldThumbs, Dtrans)


                        'Write User Comment
                        If blnUpdateExif Then
                            ' The text marker compared below means "keep the file's value". A
                            ' field is written only when it is non-empty and is not that marker,
                            ' and the image is saved afterwards.
                            If Not String.IsNullOrEmpty(UserComment) OrElse Not String.IsNullOrEmpty(Description) Then
                                If UserComment <> "" & ControlChars.NullChar & "**KEEP**" OrElse _
                                   Description <> "" & ControlChars.NullChar & "**KEEP**" Then
                                    Dim Fs As FileStream = Nothing
                                    Try
                                        If Img Is Nothing Then
                                            ' FileShare.ReadWrite lets the file stay open here
                                            ' while SaveImgProperties receives the same stream to
                                            ' write the image back.
                                            Fs = New FileStream(F, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                            Img = Image.FromStream(Fs)
                                        End If

                                        'save user comment and description
                                        If Not String.IsNullOrEmpty(UserComment) AndAlso _
                                            UserComment <> "" & ControlChars.NullChar & "**KEEP**" Then
                                            ' Stores the user comment as EXIF tag 37510 and,
                                            ' below, the description as tag 270, both as ASCII
                                            ' bytes.
                                            Exif.ClassSetProperty(Img, 37510, Exif.ClassGetBytes(UserComment), clsExif.ExifDataType.ASCII)
                                        End If
                                        If Not String.IsNullOrEmpty(Description) AndAlso _
                                            Description <> "" & ControlChars.NullChar & "**KEEP**" Then
                                            Exif.ClassSetProperty(Img, 270, Exif.ClassGetBytes(Description), clsExif.ExifDataType.ASCII)
                                        End If
                                        'save image
                                        clsGrafics.SaveImgProperties(Img, F, Fs, LVItem)
                                    Catch ex As Exception
                                        ' Rethrowing lets the outer Try roll back a transaction
                                        ' this call opened. The Finally still releases the stream
                                        ' and image first.
                                        Throw ex
                                    Finally
                                        If Not Fs Is Nothing Then
                                            Fs.Close()
                                            Fs.Dispose()
                                        End If
                                        If Not Img Is Nothing Then Img.Dispose()
                                    End Try
                                End If
                            End If
                        End If
                        ' Img may already be disposed by the Finally above. Setting it to Nothing
                        ' keeps later code from using it.
                        If Not Img Is Nothing Then Img.Dispose() : Img = Nothing
                        'Remove old thumbs
                        If Not blnKeepThumbs AndAlso Not RemoveOldThumbs Then
                            Dim oldThumb As dsPP.ThumbsRow
                            oldThumb = DBPP.GetThumbRow(Result, clsGrafics.ThumbSize)
                            If Not oldThumb Is Nothing Then
                                If CType(oldThumb.ThumbsFast, Boolean) AndAlso Not blnThumbsFast Then
                                    RemoveOldThumbs = True
                                End If
                            Else
                                RemoveOldThumbs = True
                            End If
                        End If


                        If RemoveOldThumbs Then
                            If Not Result Is Nothing Then
                                ' The large and small thumbnails are copied from the list's two
                                ' image lists at the item's index, with the global ThumbsFast flag
                                ' recorded. The first call's flags depend on whether AddPicture
                                ' reported the category link row as deleted, while the second
                                ' always passes True.
                                Thumb = DBPP.AddThumb(Result, CType(_lvData.LargeImageList.Images(LVItem.ImageIndex), Image), Not CatOPicRowDeleted, Not CatOPicRowDeleted, clsGrafics.ThumbsFast, Dtrans)
                                Thumb = DBPP.AddThumb(Result, CType(_lvData.SmallImageList.Images(LVItem.ImageIndex), Image), True, Not CatOPicRowDeleted, clsGrafics.ThumbsFast, Dtrans)
                            End If
                        End If

                    Else
                        ' Full path: decode the image, then build the thumbnails from it. Any
                        ' failure inside is logged and yields Nothing without aborting the
                        ' transaction.
                        Try
                            Dim FS As FileStream = Nothing
                            Try
                                If ftpProps Is Nothing Then
                                    ' FS stays open for the whole block because it is handed to
                                    ' SaveImgProperties later. For FTP it stays Nothing and
                                    ' ftpSize comes from the download.
                                    FS = New FileStream(F, FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                                    Img = Image.FromStream(FS)
                                    ftpSize = FS.Length
                                Else
                                    Img = clsFTPWebDav.DownloadImage(ftpProps, ftpSize)
                                End If

                                If Exif Is Nothing Then Exif = New clsExif
                                Exif.Read(Img)

                                If ftpProps Is Nothing Then
                                    FileInfo = New FileInfo(F)
                                    FileDate = FileInfo.LastWriteTime
                                    DateFileInfo = FileInfo.CreationTime
                                Else
                                    FileDate = ftpProps.extFileInfo.Date
                                    DateFileInfo = ftpProps.extFileInfo.Date
                                End If

                                ' Width and height come from the decoded image and the length from
                                ' the stream or download size. Otherwise the values are chosen as
                                ' in the fast path.
                                Result = DBPP.AddPicture(F, _
                                                If(UserComment = "", Exif.UserComment, UserComment), _
                                                If(Description = "", Exif.ImageDescription, Description), _
                                                Name, _
                                                FileDate, _
                                                If(String.IsNullOrEmpty(Exif.DateTimeTaken) OrElse Exif.DateTimeTakenToDate(Exif.DateTimeTaken) = Nothing, DateFileInfo, Exif.DateTimeTakenToDate(Exif.DateTimeTaken)), _
                                                CType(Img.Width, Long), _
                                                CType(Img.Height, Long), _
                                                ftpSize, _
                                                0, _
                                                blnUpdate, blnDontInsert, blnKeepPositionOnUpdate, blnKeepPicNameOnUpdate, _
                                                CatLastOp, _
                                                CategoryOfPictureRow, Position, _
                                                CatOPicRowDeleted, RemoveOldThumbs, Dtrans)

                                ' A deleted or detached row can't have its fields read in the
                                ' usual way, so thumbnails and list updates are skipped for it.
                                ' The EXIF write below still runs.
                                If Not Result Is Nothing AndAlso Result.RowState <> DataRowState.Deleted AndAlso Result.RowState <> DataRowState.Detached Then
                                    If Not blnKeepThumbs AndAlso Not RemoveOldThumbs Then
                                        Dim oldThumb As dsPP.ThumbsRow
                                        oldThumb = DBPP.GetThumbRow(Result, clsGrafics.ThumbSize)
                                        If oldThumb IsNot Nothing Then
                                            If CType(oldThumb.ThumbsFast, Boolean) AndAlso Not blnThumbsFast Then
                                                RemoveOldThumbs = True
                                            End If
                                        Else
                                            RemoveOldThumbs = True
                                        End If
                                    End If

                                    'set thumbs in picture row
                                    If RemoveOldThumbs Then
                                        Dim imgThumb As Image = Nothing
                                        Try
                                            If blnThumbsFast Then
                                                ' Img is passed ByRef. When it already has the
                                                ' thumbnail size, GetThumbFastFromImg replaces it
                                                ' with a copy and returns that copy, so imgThumb and
                                                ' Img are then the same object. The Finally check
                                                ' avoids disposing it twice.
                                                imgThumb = GetThumbFastFromImg(clsGrafics.ThumbSize, Img)
                                            Else
                                                imgThumb = GetThumb(clsGrafics.ThumbSize, Img)
                                            End If
                                            'AddThumb
                                            Thumb = DBPP.AddThumb(Result, imgThumb, Not CatOPicRowDeleted, Not CatOPicRowDeleted, blnThumbsFast, Dtrans)
                                            If blnThumbsFast Then
                                                'AddSamllThumb
                                                Using imgSmall As Image = GetThumbFastFromImg(32, imgThumb)
                                                    Thumb = DBPP.AddThumb(Result, imgSmall, True, Not CatOPicRowDeleted, blnThumbsFast, Dtrans)
                                                End Using
                                            Else
                                                'AddSamllThumb
                                                Using imgSmall As Image = GetThumb(32, imgThumb)
                                                    Thumb = DBPP.AddThumb(Result, imgSmall, True, Not CatOPicRowDeleted, blnThumbsFast, Dtrans)
                                                End Using
                                            End If
                                        Finally
                                            If Not imgThumb Is Nothing AndAlso imgThumb IsNot Img Then imgThumb.Dispose()
                                            imgThumb = Nothing
                                        End Try

                                    End If

                                    'set listview item in picture Row
                                    If Not LVItem Is Nothing Then
                                        ' Only data-bound items are rebound to the row. After
                                        ' regenerating thumbnails, an image index of -1 clears the
                                        ' stale picture shown in the list.
                                        If TypeOf LVItem Is clsPictureDataListview.DataLVItem Then
                                            Dim lvitem2 As clsPictureDataListview.DataLVItem
                                            lvitem2 = CType(LVItem, clsPictureDataListview.DataLVItem)

                                            If Not blnKeepThumbs Then
                                                If RemoveOldThumbs Then
                                                    _lvData.SetLVItemImageIndex(LVItem, -1)
                                                End If
                                            End If

                                            'if LVItem datarow isnot equal with Result row then datarow need to point to new picture
                                            If Not Result Is Nothing Then
                                                'fix to add CatOpicrow correct in changeRelation
                                                lvitem2.PictureRow = Result
                                            End If

                                            If Not CategoryOfPictureRow Is Nothing Then
                                                lvitem2.CatOPicsRow = CategoryOfPictureRow
                                            End If
                                            lvitem2.UpdateFromPictureRow()
                                        End If
                                    End If
                                End If

                                'Write User Comment
                                If blnUpdateExif Then
                                    If Not String.IsNullOrEmpty(UserComment) OrElse Not String.IsNullOrEmpty(Description) Then
                                        If UserComment <> "" & ControlChars.NullChar & "**KEEP**" OrElse _
                                           Description <> "" & ControlChars.NullChar & "**KEEP**" Then
                                            'save user comment and description
                                            If Not String.IsNullOrEmpty(UserComment) AndAlso _
                                                UserComment <> "" & ControlChars.NullChar & "**KEEP**" Then
                                                Exif.ClassSetProperty(Img, 37510, Exif.ClassGetBytes(UserComment), clsExif.ExifDataType.ASCII)
                                            End If
                                            If Not String.IsNullOrEmpty(Description) AndAlso _
                                                Description <> "" & ControlChars.NullChar & "**KEEP**" Then
                                                Exif.ClassSetProperty(Img, 270, Exif.ClassGetBytes(Description), clsExif.ExifDataType.ASCII)
                                            End If
                                            'save image
                                            clsGrafics.SaveImgProperties(Img, F, FS, LVItem)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Throw ex
                            Finally
                                ' Img is disposed here on every path through the block, including
                                ' after it has been saved.
                                If Not Img Is Nothing Then Img.Dispose()
                                If Not FS Is Nothing Then FS.Close() : FS.Dispose()
                            End Try
                        Catch ex As Exception
                            Try
                                gLog.WriteException(ex, TraceEventType.Error, F)
                            Catch exlog As Exception

                            End Try
                            Result = Nothing
                        End Try
                    End If

                Else
                    ' Non-image files are handled only as raw files, when the list shows raw files
                    ' and the extension matches exactly. Every other file gives Nothing without
                    ' touching the database.
                    If _lvData IsNot Nothing AndAlso _lvData.ShowRaw AndAlso Path.GetExtension(F).ToLower() = _lvData.RawExtension Then
                        Dim tmpPath As String
                        tmpPath = ""
                        ' The raw helper's thumbnail is used both for EXIF reading and as the
                        ' source for both stored thumbnails. It is disposed when the Using block
                        ' ends.
                        Using imgThumb As Image = GetImageRawThumb(F, tmpPath)
                            If Exif Is Nothing Then Exif = New clsExif
                            Exif.Read(imgThumb)

                            FileInfo = New FileInfo(F)


                            ' Raw files are stored with width and height 0 and the file's length.
                            ' Dates and text are chosen as in the image paths.
                            Result = DBPP.AddPicture(F,
                                            If(UserComment = "", Exif.UserComment, UserComment),
                                            If(Description = "", Exif.ImageDescription, Description),
                                            Name,
                                            FileInfo.LastWriteTime,
                                            If(String.IsNullOrEmpty(Exif.DateTimeTaken) OrElse Exif.DateTimeTakenToDate(Exif.DateTimeTaken) = Nothing, FileInfo.CreationTime, Exif.DateTimeTakenToDate(Exif.DateTimeTaken)),
                                            0, 0, FileInfo.Length,
                                            0, _
                                            blnUpdate, blnDontInsert, blnKeepPositionOnUpdate, blnKeepPicNameOnUpdate, _
                                            CatLastOp, _
                                            CategoryOfPictureRow, Position, CatOPicRowDeleted, RemoveOldThumbs, Dtrans)

                            If Not Result Is Nothing Then

                                'Remove old thumbs
                                If Not blnKeepThumbs AndAlso Not RemoveOldThumbs Then
                                    Dim oldThumb As dsPP.ThumbsRow
                                    oldThumb = DBPP.GetThumbRow(Result, clsGrafics.ThumbSize)
                                    If oldThumb IsNot Nothing Then
                                        If CType(oldThumb.ThumbsFast, Boolean) AndAlso Not blnThumbsFast Then
                                            RemoveOldThumbs = True
                                        End If
                                    Else
                                        RemoveOldThumbs = True
                                    End If
                                End If


                                If RemoveOldThumbs = True Then
                                    ' GetThumb returns its input unchanged when the size already
                                    ' matches. That is why the disposal below skips any result
                                    ' that is the raw thumbnail itself.
                                    Dim imgLarge, imgThumb32 As Image
                                    If Not blnThumbsFast Then
                                        imgLarge = GetThumb(clsGrafics.ThumbSize, imgThumb)
                                        imgThumb32 = GetThumb(32, imgLarge)
                                    Else
                                        imgLarge = GetThumbFastFromImg(clsGrafics.ThumbSize, imgThumb)
                                        imgThumb32 = GetThumbFastFromImg(32, imgLarge)
                                    End If
                                    Thumb = DBPP.AddThumb(Result, imgLarge, Not CatOPicRowDeleted, Not CatOPicRowDeleted, blnThumbsFast, Dtrans)
                                    'AddSamllThumb
                                    Thumb = DBPP.AddThumb(Result, imgThumb32, True, Not CatOPicRowDeleted, blnThumbsFast, Dtrans)
                                    If imgThumb32 IsNot Nothing AndAlso imgThumb32 IsNot imgThumb Then imgThumb32.Dispose()
                                    If imgLarge IsNot Nothing AndAlso imgLarge IsNot imgThumb Then imgLarge.Dispose()
                                End If

                                'set listview item in picture Row
                                If Not LVItem Is Nothing Then
                                    If TypeOf LVItem Is clsPictureDataListview.DataLVItem Then
                                        Dim lvitem2 As clsPictureDataListview.DataLVItem
                                        lvitem2 = CType(LVItem, clsPictureDataListview.DataLVItem)
                                        ' Unlike the image path, the item's picture row and
                                        ' category link row are assigned even when
                                        ' CategoryOfPictureRow is Nothing.
                                        If Not blnKeepThumbs AndAlso RemoveOldThumbs Then
                                            _lvData.SetLVItemImageIndex(LVItem, -1)
                                        End If
                                        lvitem2.PictureRow = Result
                                        lvitem2.CatOPicsRow = CategoryOfPictureRow
                                        lvitem2.UpdateFromPictureRow()
                                    End If
                                End If
                            End If
                        End Using

                    Else
                        Result = Nothing
                    End If
                End If

                ' Runs inside the transaction and before the commit, so the list can show the row
                ' before it is committed.
                If Not _lvData Is Nothing Then InsertDataLVItemCallBack(CatLastOp, Result)

                'transaction
                If BeginTransaction Then Dtrans.Commit()

            Catch ex As Exception
                If BeginTransaction Then Dtrans.Rollback()
                ' The original exception is kept as InnerException. The Finally still disposes a
                ' transaction opened here and closes a connection opened here.
                Throw New ApplicationException("Error in " & ClassName & ".InsertOrUpdateItem", ex)
            Finally
                If BeginTransaction Then Dtrans.Dispose() : Dtrans = Nothing
                If OpenedNow Then DBPP.ConPP.Close()
            End Try
        Else
            'Update already saved file with thumbnails
            Result = DBPP.AddPicture(F, _
                            If(UserComment = "" AndAlso Not Exif Is Nothing, Exif.UserComment, UserComment), _
                            If(Description = "" AndAlso Not Exif Is Nothing, Exif.ImageDescription, Description), _
                            Name, Nothing, Nothing, -1, -1, -1, 0, _
                            blnUpdate, blnDontInsert, blnKeepPositionOnUpdate, blnKeepPicNameOnUpdate, _
                            CatLastOp, _
                            CategoryOfPictureRow, Position, CatOPicRowDeleted, RemoveOldThumbs, Dtrans)

        End If

        ' Called after the database work, including in the update-only branch, so Result may be
        ' Nothing here.
        If blnAddDataItems AndAlso Not _lvData Is Nothing Then
            AddDataItemCallBack(Result)
        End If

        Return Result
    End Function

#End Region
    ''' <summary>
    ''' Adds a list item only when ParentCat is set, the written row's category is the one the list
    ''' shows, and a picture and category link row exist. Called from a worker thread, it invokes
    ''' itself on the list's UI thread. Because the list is keyed by file path, an existing item is
    ''' never added twice.
    ''' </summary>
    Private Sub InsertDataLVItemCallBack(ByVal Cat As dsPP.CategoriesRow, ByVal pic As dsPP.PicturesRow)
        If ParentCat IsNot Nothing AndAlso Cat Is _lvData.Category AndAlso Not pic Is Nothing AndAlso Not CategoryOfPictureRow Is Nothing Then
            If _lvData.InvokeRequired Then
                Dim d As New DInsertDataLVItemCallBack(AddressOf InsertDataLVItemCallBack)
                _lvData.Invoke(d, New Object() {Cat, pic})
            Else
                If Not _lvData.DataItems.ContainsKey(pic.File) Then
                    'something needs to be added to reflect thumbs in data item
                    _lvData.InsertDataLVItem(pic, CategoryOfPictureRow, ParentCat, False, True, False, Nothing, Nothing, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marshals itself to the list's UI thread like the method above, then adds a data item named
    ''' after the picture. This happens only while RootCat is the shown category and both rows
    ''' exist.
    ''' </summary>
    Private Sub AddDataItemCallBack(ByVal pic As dsPP.PicturesRow)
        If _lvData.InvokeRequired Then
            Dim d As New DAddDataItemCallBack(AddressOf AddDataItemCallBack)
            _lvData.Invoke(d, New Object() {pic})
        Else
            If Not RootCat Is _lvData.Category Then
                'shoud not occur
                Exit Sub
            End If

            If Not pic Is Nothing AndAlso Not CategoryOfPictureRow Is Nothing Then
                _lvData.DataItems.AddDataItem(pic.Name, pic, CategoryOfPictureRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the image centred in a square of the given size, keeping its aspect ratio, on a new
    ''' bitmap. Example: 800x600 at size 160 gives aspect 1.333, width 160 and height 120, drawn at
    ''' (0, 20). An image already exactly size by size is returned unchanged rather than copied.
    ''' </summary>
    Private Function GetThumb(ByVal size As Integer, ByRef img As Image) As Image
        gStatus = ClassName & ".GetThumb Start"
        Dim ImgSize As Size
        Dim SizeCalc As Size
        ImgSize = img.Size
        SizeCalc = New Size(size, size)

        If ImgSize = SizeCalc Then
            Return img
        End If

        Dim PxfOriginal As System.Drawing.Imaging.PixelFormat
        ' Graphics.FromImage rejects indexed pixel formats, so for those the thumbnail bitmap uses
        ' 32 bpp ARGB. Other formats are kept.
        If System.Enum.GetName(img.PixelFormat.GetType, img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            PxfOriginal = System.Drawing.Imaging.PixelFormat.Format32bppArgb
        Else
            PxfOriginal = img.PixelFormat
        End If

        Dim imgThumb As Bitmap
        Dim g As Graphics
        imgThumb = New Bitmap(size, size, PxfOriginal)
        g = Graphics.FromImage(imgThumb)

        Dim relativeAspect As Double
        Dim Width As Integer
        Dim Height As Integer

        relativeAspect = img.Width / img.Height

        If relativeAspect > 1 Then
            Width = size
            ' The Double result is rounded when assigned to Integer. For 600x800 at size 160 the
            ' aspect is 0.75, so the width is 120, the height 160 and the image is drawn at (20,
            ' 0).
            Height = size / relativeAspect
        Else
            Width = size * relativeAspect
            Height = size
        End If

        g.DrawImage(img, (size - Width) \ 2, (size - Height) \ 2, Width, Height)
        g.Dispose()

        Return imgThumb
    End Function

    ''' <summary>
    ''' Fast variant that scales with GetThumbnailImage and then centres the result on a square
    ''' bitmap. An image already at the target size comes back as a new Bitmap copy, which also
    ''' replaces the caller's ByRef variable. Nothing yields Nothing, and zero width or height
    ''' returns Nothing.
    ''' </summary>
    Private Function GetThumbFastFromImg(ByVal Size As Integer, ByRef img As Image) As Image
        gStatus = ClassName & ".GetThumbFastFromImg Start"
        Dim Width, Height As Integer, relativeAspect As Double
        Dim imgThumb As Bitmap
        Dim imgFinished As Image
        Dim g As Graphics
        Dim imgFinishedThumb As Image
        imgFinished = Nothing
        imgFinishedThumb = Nothing

        Try
            If Not img Is Nothing Then
                Dim ImgSize As Size
                Dim SizeCalc As Size
                ImgSize = img.Size
                SizeCalc = New Size(Size, Size)
                ' Only an image whose size differs from the target jumps to the zero-size check
                ' and then on to resizing. A matching image, or Nothing, falls through to the copy
                ' below.
                If ImgSize <> SizeCalc Then GoTo GetThumb
            End If

            If Not img Is Nothing Then img = New Bitmap(img)
            Return img
GetThumb:
            If img.Width = 0 OrElse img.Height = 0 Then
                Return Nothing
            End If

        Catch ex As Exception
            'img is no picture.
            gStatus = ClassName & ".GetThumbFastFromImg Invalid Picture!"
            clsErrorHandling.HandleError(ex, ClassName & ".GetThumbFastFromImg")
        End Try

        Dim PxfOriginal As System.Drawing.Imaging.PixelFormat
        If System.Enum.GetName(img.PixelFormat.GetType, img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            PxfOriginal = System.Drawing.Imaging.PixelFormat.Format32bppArgb
        Else
            PxfOriginal = img.PixelFormat
        End If
        gStatus = ClassName & ".GetThumbFastFromImg Resizing Image"
        imgThumb = New Bitmap(Size, Size, PxfOriginal)
        Try
            g = Graphics.FromImage(imgThumb)
            Try
                relativeAspect = img.Width / img.Height
                ' Same centring arithmetic as GetThumb. The scaled image from GetThumbnailImage is
                ' drawn and then disposed in Finally, and only the square bitmap is returned.
                If relativeAspect > 1 Then
                    Width = Size
                    Height = Size / relativeAspect
                    imgFinished = img.GetThumbnailImage(Size, Size / relativeAspect, Nothing, Nothing)
                Else
                    Width = Size * relativeAspect
                    Height = Size
                    imgFinished = img.GetThumbnailImage(Size * relativeAspect, Size, Nothing, Nothing)
                End If

                g.DrawImage(imgFinished, (Size - Width) \ 2, (Size - Height) \ 2, Width, Height)
                imgFinishedThumb = imgThumb
            Finally
                If Not g Is Nothing Then g.Dispose()
                If Not imgFinished Is Nothing Then imgFinished.Dispose()
            End Try
        Catch ex As OutOfMemoryException
            imgFinishedThumb = imgThumb
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, ClassName & ".GetThumbFastFromImg")
            imgFinishedThumb = imgThumb
        End Try
        Return imgFinishedThumb

    End Function

    ''' <summary>
    ''' Hands off to the raw thumbnail helper at ThumbSize and disposes that helper when done.
    ''' ptmpPath is passed through ByRef to the helper.
    ''' </summary>
    Private Function GetImageRawThumb(ByVal F As String, ByRef ptmpPath As String) As Image
        gStatus = ClassName & ".GetImageRawThumb Start"
        Using rawThumb As New clsGrafics.clsGetImgThumbRaw
            Return rawThumb.GetImageRawThumb(F, ptmpPath, clsGrafics.ThumbSize)
        End Using
    End Function

#End Region
#Region "Constructors"
    ''' <summary>
    ''' Each instance built this way gets its own new dataset. The other constructor shares an
    ''' existing one, including its connection.
    ''' </summary>
    Public Sub New()
        Me.DBPP = New dsPP

    End Sub
    Public Sub New(ByVal DBPP As dsPP)
        Me.DBPP = DBPP
    End Sub

#End Region

#Region "Callbacks"
    ''' <summary>
    ''' Delegate types used by the two callbacks to invoke themselves on the list view's UI thread.
    ''' </summary>
    Delegate Sub DAddDataItemCallBack(ByVal pic As dsPP.PicturesRow)
    Delegate Sub DInsertDataLVItemCallBack(ByVal Cat As dsPP.CategoriesRow, ByVal pic As dsPP.PicturesRow)
#End Region
End Class
