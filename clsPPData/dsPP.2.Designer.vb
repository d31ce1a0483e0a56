Imports System.Drawing
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports LibBrabeTro

Partial Public Class dsPP
    Inherits System.Data.DataSet

    Private Function PAddCategory( _
                ByVal Name As String, _
                ByVal IsSlideShow As Boolean, _
                Optional ByVal Folder As String = "", _
                Optional ByVal AddFilesOnCheck As Boolean = True, _
                Optional ByVal RemoveFilesOnCheck As Boolean = False, _
                Optional ByVal CategoryRowParent As CategoriesRow = Nothing, _
                Optional ByVal CategoryRow As CategoriesRow = Nothing, _
                Optional ByRef ParentCategoryRow As ParentCategoriesRow = Nothing, _
                Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing _
                ) As CategoriesRow

        Dim blnCreateTransResult As Boolean
        Dim blnConOpenResult As Boolean
        Dim CategoriesRowN As CategoriesRow
        Dim CategoriesRows(0) As CategoriesRow

        If (Not CategoryRowParent Is Nothing AndAlso CategoryRowParent Is CategoryRow) Then
            Throw New CategoryMayNotBeAddedToItselfException("Category may not be added to itself!")
        End If
        If ConPP.State = ConnectionState.Closed Then
            ConPP.Open()
            blnConOpenResult = True
        End If
        Try
            If DTrans Is Nothing Then
                DTrans = ConPP.BeginTransaction()
                blnCreateTransResult = True
            End If
            If CategoryRow Is Nothing Then
                CategoriesRowN = Categories.AddCategoriesRow(getNextMaxCatID(DTrans), Name)
                CategoriesRows(0) = CategoriesRowN
                UpdateDTCat(DTrans, CategoriesRows, True)
            Else
                CategoriesRowN = CategoryRow
            End If
            Try
                If Not CategoryRowParent Is Nothing Then
                    ParentCategoryRow = AddParentCategory(CategoriesRowN, CategoryRowParent, AddFilesOnCheck, RemoveFilesOnCheck, IsSlideShow, Folder, DTrans)
                End If
            Catch ex As System.Data.ConstraintException
                ParentCategoryRow = ParentCategories.Select("CategoryID = " & CategoriesRowN.ID & " AND ParentCategoryID = " & CategoryRowParent.ID)(0)
            End Try
            If blnCreateTransResult Then DTrans.Commit()
        Catch exp As Exception
            If blnCreateTransResult Then DTrans.Rollback()
            CategoriesRowN = Nothing
            Throw New ApplicationException("dsPP.PAddCategory Error", exp)
        Finally
            If blnCreateTransResult Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
            If blnConOpenResult Then
                ConPP.Close()
            End If
        End Try
        Return CategoriesRowN
    End Function

    Public Function AddPicture(ByVal File As String, ByVal Comment As String, ByVal Description As String, ByVal Name As String, ByVal DateLastChange As DateTime, ByVal DateCreated As DateTime, ByVal Width As Long, ByVal Height As Long, ByVal Size As Long, ByVal Flags As Long, Optional ByVal blnUpdate As Boolean = True, Optional ByVal blnDontInsert As Boolean = False, Optional ByVal blnKeepPositionOnUpdate As Boolean = False, Optional ByVal blnKeepPicNameOnUpdate As Boolean = False, Optional ByRef CategoryRow As CategoriesRow = Nothing, Optional ByRef CategoryOfPicturesRow As CategoriesOfPicturesRow = Nothing, Optional ByVal Position As Long = 0, Optional ByRef blnPictureExists As Boolean = False, Optional ByRef blnPictureHasChanged As Boolean = False, Optional ByRef DTrans As SQLiteTransaction = Nothing) As PicturesRow
        Static oAddPictureSem As System.Threading.Semaphore = New System.Threading.Semaphore(1, ClsGlobal.gmaxThreadCount + 2)

        Dim AddPictureRow As PicturesRow
        Dim PictureRows As PicturesRow()
        Dim oFoundRows As DataRow()
        Dim blnCreateTransResult As Boolean
        Dim blnConOpenResult As Boolean
        Dim intErrorCount As Integer

        ClsGlobal.gStatus = "clsDBPP.AddPicture Start"
        Try
            oAddPictureSem.WaitOne()

            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnConOpenResult = True
            End If
            AddPictureRow = Nothing
            Try
                If DTrans Is Nothing Then
                    DTrans = ConPP.BeginTransaction()
                    blnCreateTransResult = True
                End If
                Do
                    ReDim PictureRows(0)
                    oFoundRows = Pictures.Select("File = " & clsTools.MakeFitForQueryP(File, True))
                    If oFoundRows.GetUpperBound(0) = -1 Then
                        FillDTPicturesByFile(File, DTrans)
                        oFoundRows = Pictures.Select("File = " & clsTools.MakeFitForQueryP(File, True))
                    End If
                    If oFoundRows.GetUpperBound(0) > -1 Then
                        blnPictureExists = True
                        AddPictureRow = oFoundRows(0)
                        If blnUpdate Then
                            With AddPictureRow
                                If Not Description = Chr(0) & "**KEEP**" Then
                                    .Description = Description
                                End If
                                If Not Comment = Chr(0) & "**KEEP**" Then
                                    .Comment = Comment
                                End If
                                If Not blnKeepPicNameOnUpdate OrElse String.IsNullOrEmpty(.Name) Then
                                    .Name = Name
                                End If
                                If DateLastChange <> Nothing AndAlso DateCreated <> Nothing Then
                                    If .DateLastChange = DateLastChange Then
                                        If Not .DateCreated = DateCreated Then
                                            blnPictureHasChanged = True
                                        ElseIf Not .Size = Size Then
                                            blnPictureHasChanged = True
                                        Else
                                            blnPictureHasChanged = False
                                        End If
                                    Else
                                        blnPictureHasChanged = True
                                    End If
                                    .DateLastChange = DateLastChange
                                    .DateCreated = DateCreated
                                End If
                                If Width > 0 AndAlso Height > 0 Then
                                    .Width = Width
                                    .Height = Height
                                End If
                                If Size > 0 Then
                                    .Size = Size
                                End If
                            End With
                        End If
                    ElseIf Not blnDontInsert Then
                        blnPictureHasChanged = True
                        AddPictureRow = Pictures.AddPicturesRow(getNextMaxPictureID(DTrans), File, Comment, Description, Name, DateLastChange, DateCreated, Width, Height, Size, Flags)
                    End If
                    If AddPictureRow IsNot Nothing AndAlso (AddPictureRow.RowState = DataRowState.Deleted OrElse AddPictureRow.RowState = DataRowState.Detached) Then
                        ClsGlobal.gLog.WriteEntry("clsDBPP.AddPicture: " & File & " could not be added!")
                        AddPictureRow = Nothing
                        intErrorCount += 1
                        If intErrorCount < 5 AndAlso Not blnPictureExists Then
                            Continue Do
                        End If
                        Throw New ApplicationException("clsDBPP.AddPicture: PictureRow could not be added!")
                    Else
                        Exit Do
                    End If
                Loop
                If Not AddPictureRow Is Nothing AndAlso AddPictureRow.RowState <> DataRowState.Deleted AndAlso AddPictureRow.RowState <> DataRowState.Detached Then
                    If blnUpdate OrElse oFoundRows.GetUpperBound(0) = -1 Then
                        PictureRows(0) = AddPictureRow
                        UpdateDTPictures(DTrans, PictureRows, True)
                        If Not CategoryRow Is Nothing Then
                            CategoryOfPicturesRow = AddCategoryOfPicture(AddPictureRow, CategoryRow, Position, blnKeepPositionOnUpdate, DTrans)
                        End If
                    End If
                End If
                If blnCreateTransResult Then DTrans.Commit()
            Catch exp As Exception
                If blnCreateTransResult Then DTrans.Rollback()
                AddPictureRow = Nothing
                clsErrorHandling.HandleError(exp, "dsPP.AddCategory")
            Finally
                If blnCreateTransResult Then
                    DTrans.Dispose()
                    DTrans = Nothing
                End If
                If blnConOpenResult Then
                    ConPP.Close()
                End If
            End Try
        Finally
            oAddPictureSem.Release()
        End Try
        AddPicture = AddPictureRow
    End Function

    Public Function NumParents(ByVal CategoryRow As CategoriesRow, Optional ByRef DTrans As SQLiteTransaction = Nothing) As Integer
        Dim blnConOPenResult As Boolean
        Static oNumParentsCommand As SQLiteCommand
        Static oNumParentsCommandPCatID As SQLiteParameter
        Static intNumParents As Integer
        Static intPrevCatID As Integer
        Static intLastRequest As Double

        Try
            If CategoryRow.ID = intPrevCatID AndAlso Timer - intLastRequest >= 0 AndAlso Timer - intLastRequest < 1 Then
                NumParents = intNumParents
                Exit Try
            End If

            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnConOPenResult = True
            End If
            If oNumParentsCommand Is Nothing Then
                oNumParentsCommand = New SQLiteCommand( _
                    "Select COUNT(*) FROM ParentCategories WHERE CategoryID = ?", _
                    ConPP)
                oNumParentsCommandPCatID = oNumParentsCommand.Parameters.Add( _
                            "CategoryID", _
                            DbType.Int64, _
                            8, _
                            "CategoryID")
                oNumParentsCommandPCatID.Direction = ParameterDirection.Input
            End If
            oNumParentsCommandPCatID.Value = CategoryRow.ID
            oNumParentsCommand.Transaction = DTrans
            NumParents = CType(oNumParentsCommand.ExecuteScalar(), Integer)
            intNumParents = NumParents
            intPrevCatID = CategoryRow.ID
            intLastRequest = Timer
            Exit Try
        Catch exp As Exception
            clsErrorHandling.HandleError(exp, "")
        Finally
            If blnConOPenResult Then
                ConPP.Close()
            End If
        End Try

    End Function

    Public Function NumChildFolderParentCats(ByVal ParentCategoryRow As ParentCategoriesRow, ByVal Folder As String, Optional ByRef DTrans As SQLiteTransaction = Nothing) As Integer
        Dim blnConOPenResult As Boolean
        Static oPictureSelectCommand As SQLiteCommand
        Static oSelectParameterFolder As SQLiteParameter
        Static oSelectParameterPCatID As SQLiteParameter

        Try
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnConOPenResult = True
            End If
            If oPictureSelectCommand Is Nothing Then
                oPictureSelectCommand = New SQLiteCommand( _
                    "Select COUNT(*) FROM ParentCategories WHERE Folder = ? AND ParentCategoryID = ?", _
                    ConPP)
                oSelectParameterFolder = oPictureSelectCommand.Parameters.Add("@Folder", DbType.String)
                oSelectParameterFolder.Direction = ParameterDirection.Input
                oSelectParameterPCatID = oPictureSelectCommand.Parameters.Add("@ParentCategoryID", DbType.Int64, 8)
                oSelectParameterPCatID.Direction = ParameterDirection.Input
            End If
            oPictureSelectCommand.Transaction = DTrans
            ClsGlobal.gStatus = "clsDBPP.NumChildFolderParentCats Fill Pictures Add Parameter"
            oSelectParameterFolder.Value = Folder
            oSelectParameterPCatID.Value = ParentCategoryRow.CategoryID
            ClsGlobal.gStatus = "clsDBPP.NumChildFolderParentCats Fill Pictures Create Adapter"
            NumChildFolderParentCats = CType(oPictureSelectCommand.ExecuteScalar(), Integer)

        Catch exp As Exception
            clsErrorHandling.HandleError(exp, "")
        Finally
            If blnConOPenResult Then
                ConPP.Close()
            End If
        End Try
    End Function

    Public Function AddPicture(ByVal PicsRow As PicturesRow, ByVal CategoryRow As CategoriesRow, ByVal Position As Long, Optional ByRef DTrans As SQLiteTransaction = Nothing) As CategoriesOfPicturesRow
        Dim blnCreateTransResult As Boolean
        Dim blnConOpenResult As Boolean
        Dim CategoryOfPicturesRow As CategoriesOfPicturesRow

        If ConPP.State = ConnectionState.Closed Then
            ConPP.Open()
            blnConOpenResult = True
        End If
        CategoryOfPicturesRow = Nothing
        Try
            If DTrans Is Nothing Then
                DTrans = ConPP.BeginTransaction()
                blnCreateTransResult = True
            End If
            If Not CategoryRow Is Nothing Then
                CategoryOfPicturesRow = AddCategoryOfPicture(PicsRow, CategoryRow, Position, False, DTrans)
            End If
            If blnCreateTransResult Then DTrans.Commit()
        Catch exp As Exception
            If blnCreateTransResult Then DTrans.Rollback()
            CategoryOfPicturesRow = Nothing
            clsErrorHandling.HandleError(exp, "dsPP.AddCategory")
        Finally
            If blnCreateTransResult Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
            If blnConOpenResult Then
                ConPP.Close()
            End If
        End Try
        AddPicture = CategoryOfPicturesRow
    End Function

    Public Function AddParentCategory(ByVal CategoryRow As CategoriesRow, ByVal ParentCategoryRow As CategoriesRow, ByVal AddFilesOnCheck As Boolean, ByVal RemoveFilesOnCheck As Boolean, ByVal IsSlideShow As Boolean, Optional ByVal Folder As String = "", Optional ByRef dtrans As SQLiteTransaction = Nothing) As ParentCategoriesRow
        Dim oParentCategoryRow As ParentCategoriesRow
        Dim lngFlags As Long
        Dim oParentCategoryRows(0) As ParentCategoriesRow

        lngFlags = -CLng(AddFilesOnCheck) * 1 Or -CLng(RemoveFilesOnCheck) * 2 Or -CLng(IsSlideShow) * 256
        oParentCategoryRow = ParentCategories.AddParentCategoriesRow(getNextMaxParentCatID(dtrans), CategoryRow, ParentCategoryRow, Folder, lngFlags)
        oParentCategoryRows(0) = oParentCategoryRow
        UpdateDTParentCat(dtrans, oParentCategoryRows, True)
        Return oParentCategoryRow

    End Function

    Public Function HasSameParents(ByVal ChildCategory As CategoriesRow, ByVal CategoryParent As CategoriesRow) As Boolean
        If ChildCategory.RowState = DataRowState.Detached _
                    OrElse ChildCategory.RowState = DataRowState.Deleted _
                    Then
            Return False
        End If
        If ChildCategory Is CategoryParent Then
            Return True
        End If

        If CategoryParent IsNot Categories.Item(0) Then
            For Each ParentRow As ParentCategoriesRow In CategoryParent.GetParentCategoriesRowsByParentCatCat_Cat
                If ParentRow.CategoriesRowByParentCatCat_Cat Is ChildCategory Then
                    Return True
                End If
                Dim rtn As Boolean = HasSameParents(ChildCategory, ParentRow.CategoriesRowByParentCatParentCat_Cat)
                If rtn = True Then
                    Return rtn
                End If
            Next
        End If
        Return False
    End Function

    Public Function AddCategoryOfPicture(ByVal PictureRow As PicturesRow, ByVal CategoryRow As CategoriesRow, ByVal Position As Long, Optional ByVal KeepPositionOnUpdate As Boolean = False, Optional ByRef dTrans As SQLiteTransaction = Nothing) As CategoriesOfPicturesRow
        Dim categoryOfPicturesRowTmp As CategoriesOfPicturesRow
        Dim blnStoreCategoriesOfPictureRow As Boolean
        Dim oCategoriesOfPictures(0) As CategoriesOfPicturesRow

        EnforceConstraints = True
        If PictureRow Is Nothing _
                OrElse PictureRow.RowState = DataRowState.Detached _
                OrElse PictureRow.RowState = DataRowState.Deleted Then
            Throw (New ApplicationException("AddCategoryOfPicture: Invalid PictureRow!"))
        End If
        Try
            categoryOfPicturesRowTmp = CategoriesOfPictures.AddCategoriesOfPicturesRow( _
                                                getNextMaxCatOPicsID(dTrans), _
                                                CType(PictureRow, PicturesRow), _
                                                CategoryRow, _
                                                Position)
            blnStoreCategoriesOfPictureRow = True
        Catch ex2 As System.Data.ConstraintException
            _CatOPicsID -= 1
            categoryOfPicturesRowTmp = CategoriesOfPictures.FindByCategoryPicture(CategoryRow.ID, PictureRow.ID)
            If Not KeepPositionOnUpdate AndAlso Position > -1 Then
                categoryOfPicturesRowTmp.Position = Position
                blnStoreCategoriesOfPictureRow = True
            End If
            EnforceConstraints = True
        End Try
        If blnStoreCategoriesOfPictureRow Then
            oCategoriesOfPictures(0) = categoryOfPicturesRowTmp
            UpdateDTCatOPics(dTrans, oCategoriesOfPictures, True)
        End If
        Return categoryOfPicturesRowTmp

    End Function

    Public Function AddThumb(ByVal PictureRow As PicturesRow, ByVal Img As Image, ByVal blnDontFill As Boolean, ByVal blnDontSearch As Boolean, ByVal blnThumbsFast As Boolean, Optional ByRef DTrans As SQLiteTransaction = Nothing) As ThumbsRow
        Dim oThumbsRow As ThumbsRow
        Dim intTry As Integer
        Dim intSize As Integer

        _Sem.WaitOne()
        oThumbsRow = Nothing
        Try
            If Not Img Is Nothing Then
                intSize = If(Img.Width > Img.Height, Img.Width, Img.Height)

                Dim oThumbsRows(0) As ThumbsRow
                If PictureRow Is Nothing _
                        OrElse PictureRow.RowState = DataRowState.Deleted _
                        OrElse PictureRow.RowState = DataRowState.Detached Then
                    Throw New ApplicationException("AddThumb: Invalid Picturerow!")
                End If
                If Not blnDontFill Then
                    FillThumbs(PictureRow.ID)
                End If
                If Not blnDontSearch Then
                    For Each ThisThumbsRow As ThumbsRow In PictureRow.GetThumbsRows
                        If ThisThumbsRow.AbsSize = intSize Then
                            oThumbsRow = ThisThumbsRow
                            oThumbsRow.Thumb = clsGrafics.ImageToByte(Img)
                            Exit For
                        End If
                    Next
                End If
                If oThumbsRow Is Nothing Then
                    Do
                        Try
                            oThumbsRow = Thumbs.AddThumbsRow(getNextMaxThumbID(), PictureRow, intSize, clsGrafics.ImageToByte(Img))
                            Exit Do
                        Catch ex As Exception
                            intTry += 1
                            If intTry < 5 Then
                                Continue Do
                            Else
                                Throw
                            End If
                        End Try
                    Loop
                End If
                oThumbsRow.ThumbsFast = blnThumbsFast
                oThumbsRows(0) = oThumbsRow
                UpdateDTThumbs(DTrans, oThumbsRows, True)
            End If
        Catch exp As Exception
            clsErrorHandling.HandleError(exp, "dsPP.AddThumb")
        Finally
            _Sem.Release()
        End Try
        Return oThumbsRow
    End Function

    Public Function AddThumb(ByVal PictureRow As PicturesRow, ByVal ArrImg As Byte(), ByVal blnDontFill As Boolean, ByVal blnDontSearch As Boolean, ByVal blnThumbsFast As Boolean, Optional ByRef DTrans As SQLiteTransaction = Nothing) As ThumbsRow
        Dim img As Image = Nothing
        Dim oThumbsRow As ThumbsRow
        Dim intTry As Integer
        Dim intSize As Integer

        _Sem.WaitOne()
        oThumbsRow = Nothing
        Try
            img = clsGrafics.ImageFROMByte(ArrImg)
            If Not img Is Nothing Then
                intSize = If(img.Width > img.Height, img.Width, img.Height)

                Dim oThumbsRows(0) As ThumbsRow
                If PictureRow Is Nothing _
                        OrElse PictureRow.RowState = DataRowState.Deleted _
                        OrElse PictureRow.RowState = DataRowState.Detached Then
                    Throw New ApplicationException("AddThumb: Invalid Picturerow!")
                End If
                If Not blnDontFill Then
                    FillThumbs(PictureRow.ID)
                End If
                If Not blnDontSearch Then
                    For Each ThisThumbsRow As ThumbsRow In PictureRow.GetThumbsRows
                        If ThisThumbsRow.AbsSize = intSize Then
                            oThumbsRow = ThisThumbsRow
                            oThumbsRow.Thumb = ArrImg
                            Exit For
                        End If
                    Next
                End If
                If oThumbsRow Is Nothing Then
                    Do
                        Try
                            oThumbsRow = Thumbs.AddThumbsRow(getNextMaxThumbID(), PictureRow, intSize, ArrImg)
                            Exit Do
                        Catch ex As Exception
                            intTry += 1
                            If intTry < 5 Then
                                Continue Do
                            Else
                                Throw
                            End If
                        End Try
                    Loop
                End If
                oThumbsRow.ThumbsFast = blnThumbsFast
                oThumbsRows(0) = oThumbsRow
                UpdateDTThumbs(DTrans, oThumbsRows, True)
            End If
        Catch exp As Exception
            clsErrorHandling.HandleError(exp, "dsPP.AddThumb")
        Finally
            If img IsNot Nothing Then img.Dispose()
            _Sem.Release()
        End Try
        Return oThumbsRow
    End Function

    Public Function GetThumb(ByVal PictureRow As PicturesRow, ByVal size As Integer) As Image
        Dim img As Image
        Dim oThumb As ThumbsRow

        ClsGlobal.gStatus = "clsDBPP.GetThumb Start"
        Try
            For Each oThumb In PictureRow.GetThumbsRowsAndFill
                If oThumb.AbsSize = size Then
                    img = clsGrafics.ImageFROMByte(oThumb.Thumb)
                    Return img
                End If
            Next
            Return Nothing
        Catch exp As Exception
            clsErrorHandling.HandleError(exp, "clsDBPP.GetThumb")
            img = Nothing
        End Try
        Return img
    End Function

    Public Function GetThumbRow(ByVal PictureRow As PicturesRow, ByVal size As Integer) As ThumbsRow
        Dim oThumb As ThumbsRow
        Dim oThumbsGet As ThumbsRow()

        Try
            _Sem.WaitOne()
            oThumbsGet = PictureRow.GetThumbsRowsAndFill
            For Each oThumb In oThumbsGet
                If oThumb.AbsSize = size Then
                    Return oThumb
                End If
            Next
            Return Nothing
        Finally
            _Sem.Release()
        End Try
    End Function

End Class
