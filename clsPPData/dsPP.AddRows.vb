' Adds, reorders and links rows for pictures, categories, parent-category links, category
' memberships and thumbnails in this dataset, and writes each change to the SQLite database
' through ConPP. Most methods follow one pattern: open ConPP if it is closed, begin a transaction
' if the caller passed none, write through the UpdateDT* helpers, then commit and dispose only a
' transaction they began themselves and close only a connection they opened. Passing DTrans ByRef
' lets a caller group several calls into one transaction, and nested calls pass it on so they
' don't commit early. AddPicture hands off to AddCategoryOfPicture, and PAddCategory hands off to
' AddParentCategory. Progress and elapsed ticks are written to clsglobal.gStatus throughout.
Imports System
Imports System.IO
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic
Imports System.Data.SQLite
Imports System.Drawing
Imports LibBrabeTro

Partial Public Class dsPP
    Inherits Global.System.Data.DataSet

    ' - - - D A T A   A C C E S S   M E T H O D S - - -
    Public Sub SetPosition(ByVal CatOPicsRow As CategoriesOfPicturesRow, ByVal Position As Long, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing)
        ' These flags record whether this call began the transaction or opened the connection, so
        ' Finally commits, disposes or closes only what it created; a caller's transaction stays
        ' open for the caller.
        Dim blnCommitTrans, blnCloseConnection As Boolean
        clsglobal.gStatus = "clsDBPP.SetPosition Start"
        ' Each gStatus entry below shows the ticks elapsed since this point, to trace how long
        ' each step takes.
        Dim StartTimer As Long = Now.Ticks
        If ConPP.State = ConnectionState.Closed Then
            ConPP.Open()
            blnCloseConnection = True
        End If
        clsglobal.gStatus = "Connection Opened: " & Now.Ticks - StartTimer

        Try
            If DTrans Is Nothing Then
                DTrans = ConPP.BeginTransaction()
                blnCommitTrans = True
            End If
            clsglobal.gStatus = "TransactionCreated: " & Now.Ticks - StartTimer
            Dim rows() As System.Data.DataRow = Nothing
            ' The row is first taken out of its old slot only if it has a positive position: every
            ' row of the same category with a higher position moves down by one, closing the gap.
            If Not CatOPicsRow.IsPositionNull AndAlso CatOPicsRow.Position > 0 Then
                clsglobal.gStatus = "clsDBPP.SetPosition Look for existing Position"
                ' This looks for a row at the target position before the gap is closed. If the row
                ' already sits at the target, it finds itself.
                rows = CategoriesOfPictures.Select("CategoryID = " & CatOPicsRow.CategoryID & " AND Position = " & Position)
                clsglobal.gStatus = "clsDBPP.SetPosition Fill up oldPosition"
                For Each row As CategoriesOfPicturesRow In CType(CategoriesOfPictures.Select("CategoryID = " & CatOPicsRow.CategoryID & " AND Position > " & CatOPicsRow.Position, "Position ASC"), CategoriesOfPicturesRow())
                    row.Position -= 1
                Next
                clsglobal.gStatus = "row.Position-1: " & Now.Ticks - StartTimer
            End If
            If rows Is Nothing OrElse rows.GetUpperBound(0) <> -1 Then
                ' A target of zero or less shifts no other row; the row simply gets that value
                ' after leaving its old slot.
                If Position > 0 Then
                    clsglobal.gStatus = "clsDBPP.SetPosition Make Free new Position"
                    For Each row As CategoriesOfPicturesRow In CType(CategoriesOfPictures.Select("CategoryID = " & CatOPicsRow.CategoryID & " AND Position >= " & Position, "Position ASC"), CategoriesOfPicturesRow())
                        row.Position += 1
                    Next
                    clsglobal.gStatus = "row.Position+1: " & Now.Ticks - StartTimer
                End If
            End If
            clsglobal.gStatus = "clsDBPP.SetPosition SetNew Position: " & Position
            CatOPicsRow.Position = Position
            clsglobal.gStatus = "New Position: " & Now.Ticks - StartTimer
            clsglobal.gStatus = "clsDBPP.SetPosition Update Position"
            ' This call passes Nothing instead of a one-row array like the other methods here do;
            ' at this point the shifted neighbours have changed in memory as well as the row
            ' itself.
            UpdateDTCatOPics(DTrans, Nothing, True)
            clsglobal.gStatus = "Update DTCatOPics: " & Now.Ticks - StartTimer
            If blnCommitTrans Then
                clsglobal.gStatus = "clsDBPP.SetPosition Commit Trans"
                DTrans.Commit()
                clsglobal.gStatus = "Commit: " & Now.Ticks - StartTimer
            End If
        Catch ex As Exception
            ' The rollback undoes only database writes; the DataTable positions changed above keep
            ' their new values, and the error is handled here rather than thrown to the caller.
            If blnCommitTrans Then DTrans.Rollback()
            clsErrorHandling.HandleError(ex, "")
        Finally
            If blnCommitTrans Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
            If blnCloseConnection Then ConPP.Close()
        End Try
        clsglobal.gStatus = "Finished: " & Now.Ticks - StartTimer
    End Sub
    ''' <summary>
    ''' Creates a new category, or uses CategoryRow if one is given, and links it under
    ''' CategoryRowParent if given, all in one transaction. ParentCategoryRow receives the link row.
    ''' Unlike the other methods here, any failure is rethrown wrapped in an ApplicationException.
    ''' </summary>
    Private Function PAddCategory(ByVal Name As String, ByVal IsSlideShow As Boolean, Optional ByVal Folder As String = "", Optional ByVal AddFilesOnCheck As Boolean = True, Optional ByVal RemoveFilesOnCheck As Boolean = False, Optional ByVal CategoryRowParent As CategoriesRow = Nothing, Optional ByVal CategoryRow As CategoriesRow = Nothing, Optional ByRef ParentCategoryRow As ParentCategoriesRow = Nothing, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing) As CategoriesRow
        ' This check compares references only, and only when a parent is given.
        If Not CategoryRowParent Is Nothing AndAlso CategoryRowParent Is CategoryRow Then Throw New CategoryMayNotBeAddedToItselfException("Category may not be added to itself!")
        Dim blnCommitTrans, blnCloseConnection As Boolean
        If ConPP.State = ConnectionState.Closed Then
            ConPP.Open()
            blnCloseConnection = True
        End If
        Dim NewCat As CategoriesRow
        ' This is a one-element array because UpdateDTCat takes an array of rows.
        Dim Cats(0) As CategoriesRow
        Try
            If DTrans Is Nothing Then
                DTrans = ConPP.BeginTransaction()
                blnCommitTrans = True
            End If
            If CategoryRow Is Nothing Then
                ' The new ID is fetched within the same transaction as the insert.
                NewCat = Categories.AddCategoriesRow(getNextMaxCatID(DTrans), Name)
                Cats(0) = NewCat
                UpdateDTCat(DTrans, Cats, True)
            Else
                NewCat = CategoryRow
            End If
            Try
                If Not CategoryRowParent Is Nothing Then
                    ' The link is written through the same transaction, so a later failure rolls
                    ' it back together with the new category.
                    ParentCategoryRow = AddParentCategory(NewCat, CategoryRowParent, AddFilesOnCheck, RemoveFilesOnCheck, IsSlideShow, Folder, DTrans)
                End If
            Catch cex As System.Data.ConstraintException
                ' A ConstraintException here means the link already exists, so the existing link
                ' row is looked up and returned. Adding a duplicate link is therefore not an
                ' error. Index 0 requires a matching row to exist.
                ParentCategoryRow = CType(Me.ParentCategories.Select("CategoryID = " & NewCat.ID & " AND ParentCategoryID = " & CategoryRowParent.ID)(0), ParentCategoriesRow)
            End Try
            If blnCommitTrans Then
                DTrans.Commit()
            End If
        Catch ex As Exception
            If blnCommitTrans Then
                DTrans.Rollback()
            End If
            ' The exception is thrown on the next line, so this Nothing is never returned.
            NewCat = Nothing
            Throw New ApplicationException("dsPP.PAddCategory Error", ex)
        Finally
            If blnCommitTrans Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
            If blnCloseConnection Then
                ConPP.Close()
            End If
        End Try
        Return NewCat
    End Function
    ''' <summary>
    ''' Finds the picture row for File, loading it from the database if it is not in memory. It
    ''' updates that row when blnUpdate is set, or adds a new row unless blnDontInsert is set, then
    ''' optionally places the picture in CategoryRow. blnPictureExists and blnPictureHasChanged
    ''' report the outcome. Returns Nothing on failure or when nothing is found or inserted.
    ''' </summary>
    Public Function AddPicture(ByVal File As String, ByVal Comment As String, ByVal Description As String, ByVal Name As String, ByVal DateLastChange As DateTime, ByVal DateCreated As DateTime, ByVal Width As Long, ByVal Height As Long, ByVal Size As Long, ByVal Flags As Long, Optional ByVal blnUpdate As Boolean = True, Optional ByVal blnDontInsert As Boolean = False, Optional ByVal blnKeepPositionOnUpdate As Boolean = False, Optional ByVal blnKeepPicNameOnUpdate As Boolean = False, Optional ByRef CategoryRow As CategoriesRow = Nothing, Optional ByRef CategoryOfPicturesRow As CategoriesOfPicturesRow = Nothing, Optional ByVal Position As Long = 0, Optional ByRef blnPictureExists As Boolean = False, Optional ByRef blnPictureHasChanged As Boolean = False, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing) As PicturesRow

        ' A Static local in an instance method belongs to the dsPP instance. With an initial count
        ' of 1, only one AddPicture call on this instance runs at a time.
        Static Sem As New System.Threading.Semaphore(1, clsglobal.gmaxThreadCount + 2)
        clsglobal.gStatus = "clsDBPP.AddPicture Start"
        Dim res As PicturesRow
        Dim blnCommitTrans, blnCloseConnection As Boolean
        Try
            Sem.WaitOne()
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnCloseConnection = True
            End If
            res = Nothing
            Try
                If DTrans Is Nothing Then
                    DTrans = ConPP.BeginTransaction()
                    blnCommitTrans = True
                End If
                Dim a As Integer
                Dim rows() As System.Data.DataRow
                Dim ps() As PicturesRow
                Do
                    ReDim ps(0)
                    ' The file path goes into the filter after being formatted by
                    ' clsTools.MakeFitForQueryP.
                    rows = Me.Pictures.Select("File = " & clsTools.MakeFitForQueryP(File, True))
                    ' Only when no row is in memory are matching rows loaded from the database
                    ' with FillDTPicturesByFile; then the select is repeated.
                    If rows.GetUpperBound(0) = -1 Then
                        FillDTPicturesByFile(File, DTrans)
                        rows = Me.Pictures.Select("File = " & clsTools.MakeFitForQueryP(File, True))
                    End If
                    If rows.GetUpperBound(0) > -1 Then
                        blnPictureExists = True
                        res = CType(rows(0), PicturesRow)
                        With res
                            If blnUpdate Then
                                ' An argument of Chr(0) followed by "**KEEP**" leaves the stored
                                ' Description unchanged; Comment below uses the same marker.
                                If Description <> "" & Chr(0) & "**KEEP**" Then .Description = Description
                                If Comment <> "" & Chr(0) & "**KEEP**" Then .Comment = Comment
                                ' The stored name is kept only when blnKeepPicNameOnUpdate is set
                                ' and a non-empty name already exists.
                                If blnKeepPicNameOnUpdate = False OrElse String.IsNullOrEmpty(.Name) Then .Name = Name

                                ' A DateTime compared with Nothing is DateTime.MinValue, so change
                                ' detection and date updates run only when both dates are given.
                                ' The comparison uses the incoming Size as passed: a stored size
                                ' of 500 against an incoming 0 counts as changed, even though the
                                ' size itself is not overwritten.
                                If Not DateLastChange = Nothing AndAlso Not DateCreated = Nothing Then
                                    If .DateLastChange <> DateLastChange OrElse .DateCreated <> DateCreated OrElse .Size <> Size Then
                                        blnPictureHasChanged = True
                                    Else
                                        blnPictureHasChanged = False
                                    End If
                                    .DateLastChange = DateLastChange
                                    .DateCreated = DateCreated
                                End If

                                ' Stored dimensions are replaced only by new values above zero.
                                ' Size below follows the same rule.
                                If Width > 0 AndAlso Height > 0 Then
                                    .Width = Width
                                    .Height = Height
                                End If
                                If Size > 0 Then
                                    .Size = Size
                                End If
                            End If
                        End With

                    ElseIf Not blnDontInsert Then

                        ' A newly added picture always counts as changed.
                        blnPictureHasChanged = True
                        res = Me.Pictures.AddPicturesRow(getNextMaxPictureID(DTrans), File, Comment, Description, Name, DateLastChange, DateCreated, Width, Height, Size, Flags)

                    End If

                    ' A result that is deleted or detached is dropped. For a picture not found as
                    ' existing, the loop tries again up to five times in total (a counts the
                    ' failures); otherwise it throws, and the handler below returns Nothing.
                    If Not res Is Nothing AndAlso (res.RowState = DataRowState.Deleted OrElse res.RowState = DataRowState.Detached) Then
                        clsglobal.gLog.WriteEntry("clsDBPP.AddPicture: " & File & " could not be added!")
                        res = Nothing
                        a += 1
                        If a < 5 AndAlso blnPictureExists = False Then Continue Do
                        Throw New ApplicationException("clsDBPP.AddPicture: PictureRow could not be added!")
                    End If
                    Exit Do
                Loop

                If Not res Is Nothing AndAlso res.RowState <> DataRowState.Deleted AndAlso res.RowState <> DataRowState.Detached Then

                    ' Rows are written only when blnUpdate is set or no existing row was found. An
                    ' existing row found without blnUpdate is neither written nor linked to
                    ' CategoryRow.
                    If blnUpdate OrElse rows.GetUpperBound(0) = -1 Then
                        ps(0) = res
                        UpdateDTPictures(DTrans, ps, True)
                        If Not CategoryRow Is Nothing Then
                            ' The category link uses the same transaction, so it commits or rolls
                            ' back together with the picture row.
                            CategoryOfPicturesRow = AddCategoryOfPicture(res, CategoryRow, Position, blnKeepPositionOnUpdate, DTrans)
                        End If
                    End If
                End If
                If blnCommitTrans Then DTrans.Commit()
            Catch ex As Exception
                If blnCommitTrans Then DTrans.Rollback()
                res = Nothing
                ' The exception is handled here and Nothing is returned, so callers must check for
                ' Nothing.
                clsErrorHandling.HandleError(ex, "dsPP.AddCategory")
            Finally
                If blnCommitTrans Then
                    DTrans.Dispose()
                    DTrans = Nothing
                End If
                If blnCloseConnection Then
                    ConPP.Close()
                End If
            End Try
        Finally
            ' The outer Finally releases the semaphore even when the inner block failed.
            Sem.Release()
        End Try
        Return res
    End Function
    ''' <summary>
    ''' These fields cache the last NumParents result: the category ID, its count, and the Timer
    ''' value (seconds since midnight) when it was read.
    ''' </summary>
    Private gLastNumParentsID As Integer
    Private gLastNumParentsCount As Integer
    ''' <summary>
    ''' The command and its parameter are built once on ConPP and reused on every call.
    ''' </summary>
    Private LastNumParentsAddCommand As System.Data.SQLite.SQLiteCommand
    Private LastNumParentsAddCommandParam1 As System.Data.SQLite.SQLiteParameter
    Private gLastTimer As Double
    Public Function NumParents(ByVal CategoryRow As CategoriesRow, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing) As Integer
        Dim blnCloseConnection As Boolean
        Try
            ' A repeat request for the same category within one second returns the cached count
            ' without a query. Example: ID 7 counted at Timer 100.2 is served from cache at 100.9,
            ' but queried again at 101.3.
            If CategoryRow.ID = gLastNumParentsID AndAlso Math.Abs(Timer - gLastTimer) < 1 Then
                NumParents = gLastNumParentsCount
                Exit Function
            End If

            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnCloseConnection = True
            End If
            If LastNumParentsAddCommand Is Nothing Then
                LastNumParentsAddCommand = New SQLiteCommand("Select COUNT(*) FROM ParentCategories WHERE CategoryID = ?", ConPP)
                LastNumParentsAddCommandParam1 = LastNumParentsAddCommand.Parameters.Add("CategoryID", DbType.Int64, 8, "CategoryID")
                LastNumParentsAddCommandParam1.Direction = ParameterDirection.Input
            End If
            Dim res As Integer
            LastNumParentsAddCommandParam1.Value = CategoryRow.ID
            ' The transaction is assigned on every call, so a transaction from an earlier call is
            ' never reused; with Nothing, the query runs outside any transaction.
            LastNumParentsAddCommand.Transaction = DTrans
            ' COUNT(*) comes back as a 64-bit value and is narrowed with CInt.
            res = CInt(LastNumParentsAddCommand.ExecuteScalar)
            gLastNumParentsCount = res
            gLastNumParentsID = CInt(CategoryRow.ID)
            gLastTimer = Timer
            NumParents = res
        Catch ex As Exception
            ' On error the function returns its default of 0.
            clsErrorHandling.HandleError(ex, "")
        Finally
            If blnCloseConnection Then
                ConPP.Close()
            End If
        End Try
    End Function
    Private LastNumChildFolderParentCatsAddCommand As System.Data.SQLite.SQLiteCommand
    Private LastNumChildFolderParentCatsAddCommandParam1 As System.Data.SQLite.SQLiteParameter
    Private LastNumChildFolderParentCatsAddCommandParam2 As System.Data.SQLite.SQLiteParameter
    ''' <summary>
    ''' Counts ParentCategories rows that have the given Folder and whose ParentCategoryID equals
    ''' the CategoryID of the passed link row. Returns 0 on error.
    ''' </summary>
    Public Function NumChildFolderParentCats(ByVal ParentCategoryRow As ParentCategoriesRow, ByVal Folder As String, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing) As Integer
        Dim blnCloseConnection As Boolean
        Try
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnCloseConnection = True
            End If
            ' The command is prepared once with two positional ? parameters, bound in the order
            ' Folder, then ParentCategoryID.
            If LastNumChildFolderParentCatsAddCommand Is Nothing Then
                LastNumChildFolderParentCatsAddCommand = New SQLiteCommand("Select COUNT(*) FROM ParentCategories WHERE Folder = ? AND ParentCategoryID = ?", ConPP)
                LastNumChildFolderParentCatsAddCommandParam1 = LastNumChildFolderParentCatsAddCommand.Parameters.Add("@Folder", DbType.String)
                LastNumChildFolderParentCatsAddCommandParam1.Direction = ParameterDirection.Input
                LastNumChildFolderParentCatsAddCommandParam2 = LastNumChildFolderParentCatsAddCommand.Parameters.Add("@ParentCategoryID", DbType.Int64, 8)
                LastNumChildFolderParentCatsAddCommandParam2.Direction = ParameterDirection.Input
            End If

            Dim res As Integer
            LastNumChildFolderParentCatsAddCommand.Transaction = DTrans
            clsglobal.gStatus = "clsDBPP.NumChildFolderParentCats Fill Pictures Add Parameter"
            LastNumChildFolderParentCatsAddCommandParam1.Value = Folder
            ' The value bound is the link row's CategoryID, not its own ParentCategoryID.
            LastNumChildFolderParentCatsAddCommandParam2.Value = ParentCategoryRow.CategoryID
            clsglobal.gStatus = "clsDBPP.NumChildFolderParentCats Fill Pictures Create Adapter"
            res = CInt(LastNumChildFolderParentCatsAddCommand.ExecuteScalar)

            NumChildFolderParentCats = res
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
        Finally
            If blnCloseConnection Then

                ConPP.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Places an existing picture row in CategoryRow at Position, always replacing any existing
    ''' position. Uses its own transaction when none is given. Returns Nothing when CategoryRow is
    ''' Nothing or on error.
    ''' </summary>
    Public Function AddPicture(ByVal PicsRow As PicturesRow, ByVal CategoryRow As CategoriesRow, ByVal Position As Long, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing) As CategoriesOfPicturesRow
        Dim blnCommitTrans, blnCloseConnection As Boolean
        If ConPP.State = ConnectionState.Closed Then
            ConPP.Open()
            blnCloseConnection = True
        End If
        Dim res As CategoriesOfPicturesRow = Nothing
        Try
            If DTrans Is Nothing Then
                DTrans = ConPP.BeginTransaction()
                blnCommitTrans = True
            End If
            If Not CategoryRow Is Nothing Then
                res = AddCategoryOfPicture(PicsRow, CategoryRow, Position, False, DTrans)
            End If
            If blnCommitTrans Then
                DTrans.Commit()
            End If
        Catch ex As Exception
            If blnCommitTrans Then
                DTrans.Rollback()
            End If
            res = Nothing
            clsErrorHandling.HandleError(ex, "dsPP.AddCategory")
        Finally
            If blnCommitTrans Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
            If blnCloseConnection Then
                ConPP.Close()
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Neither opens the connection nor begins a transaction itself; it writes through whatever
    ''' dtrans the caller supplies.
    ''' </summary>
    Public Function AddParentCategory(ByVal CategoryRow As CategoriesRow, ByVal ParentCategoryRow As CategoriesRow, ByVal AddFilesOnCheck As Boolean, ByVal RemoveFilesOnCheck As Boolean, ByVal IsSlideShow As Boolean, Optional ByVal Folder As String = "", Optional ByRef dtrans As System.Data.SQLite.SQLiteTransaction = Nothing) As ParentCategoriesRow
        Dim res As ParentCategoriesRow
        Dim pa1(0) As ParentCategoriesRow
        ' The flag bits are: 1 add files on check, 2 remove files on check, 256 slide show.
        ' Example: add files plus slide show gives 1 Or 256 = 257.
        Dim Flags As Long = If(AddFilesOnCheck, 1, 0) Or If(RemoveFilesOnCheck, 2, 0) Or If(IsSlideShow, 256, 0)
        ' A duplicate link raises ConstraintException here, which PAddCategory catches and
        ' resolves.
        res = ParentCategories.AddParentCategoriesRow(getNextMaxParentCatID(dtrans), CategoryRow, ParentCategoryRow, Folder, Flags)
        pa1(0) = res
        UpdateDTParentCat(dtrans, pa1, True)
        Return res
    End Function
    ''' <summary>
    ''' Returns True when ChildCategory is CategoryParent, or is reached from CategoryParent by
    ''' following ParentCategories rows recursively. At each row it checks
    ''' CategoriesRowByParentCatCat_Cat against ChildCategory and otherwise recurses into
    ''' CategoriesRowByParentCatParentCat_Cat. The walk does not go past Categories(0).
    ''' </summary>
    Public Function HasSameParents(ByVal ChildCategory As CategoriesRow, ByVal CategoryParent As CategoriesRow) As Boolean
        ' A detached or deleted child is never matched.
        If ChildCategory.RowState = DataRowState.Detached OrElse ChildCategory.RowState = DataRowState.Deleted Then Return False
        If ChildCategory Is CategoryParent Then Return True
        If Not CategoryParent Is Categories(0) Then
            Dim sh As Boolean
            For Each pc As ParentCategoriesRow In CategoryParent.GetParentCategoriesRowsByParentCatCat_Cat
                If pc.CategoriesRowByParentCatCat_Cat Is ChildCategory Then Return True
                sh = HasSameParents(ChildCategory, pc.CategoriesRowByParentCatParentCat_Cat)
                If sh Then Return sh
            Next
        End If
        Return False
    End Function
    Public Function AddCategoryOfPicture(ByVal PictureRow As PicturesRow, ByVal CategoryRow As CategoriesRow, ByVal Position As Long, Optional ByVal KeepPositionOnUpdate As Boolean = False, Optional ByRef dTrans As System.Data.SQLite.SQLiteTransaction = Nothing) As CategoriesOfPicturesRow
        Dim CatOPRow As CategoriesOfPicturesRow
        Dim doupdate As Boolean
        Dim co1(0) As CategoriesOfPicturesRow

        ' With constraints enforced, adding a (category, picture) pair that already exists throws
        ' ConstraintException, which selects the update path below.
        EnforceConstraints = True
        If PictureRow Is Nothing OrElse PictureRow.RowState = DataRowState.Detached OrElse PictureRow.RowState = DataRowState.Deleted Then
            Throw New ApplicationException("AddCategoryOfPicture: Invalid PictureRow!")
        End If
        Try
            ' When this add fails on a constraint, the catch decrements _CatOPicsID after the ID
            ' drawn here.
            CatOPRow = CategoriesOfPictures.AddCategoriesOfPicturesRow(getNextMaxCatOPicsID(dTrans), PictureRow, CategoryRow, Position)
            doupdate = True
        Catch ex As Data.ConstraintException
            'The Row existed allready, because we added the row
            'to the datatable by Assigning it.
            _CatOPicsID -= 1
            CatOPRow = CategoriesOfPictures.FindByCategoryPicture(CategoryRow.ID, PictureRow.ID)

            ' For an existing link, the position is replaced unless KeepPositionOnUpdate is set or
            ' Position is negative; Position 0 still overwrites. If the position is not replaced,
            ' nothing is written.
            If KeepPositionOnUpdate = False AndAlso Position > -1 Then
                CatOPRow.Position = Position
                doupdate = True
            End If
            'Here, we found the ID of the Row Physically inside the DB.
            'So we can keep it.
            Me.EnforceConstraints = True
        End Try

        ' Only a new link or a repositioned one is written to the database.
        If doupdate Then
            co1(0) = CatOPRow
            UpdateDTCatOPics(dTrans, co1, True)
        End If
        Return CatOPRow
    End Function

    Public Function AddThumb(ByVal PictureRow As PicturesRow, ByVal Img As Image, ByVal blnDontFill As Boolean, ByVal blnDontSearch As Boolean, ByVal blnThumbsFast As Boolean, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing) As ThumbsRow
        ' _Sem lets only one AddThumb call run at a time.
        _Sem.WaitOne()
        Dim thr As ThumbsRow = Nothing
        Try
            If Not Img Is Nothing Then
                ' The thumbnail size key is the longer side: a 160×120 image gives 160, which is
                ' matched against AbsSize.
                Dim Size As Integer = If(Img.Width > Img.Height, Img.Width, Img.Height)
                Dim row(0) As ThumbsRow
                If PictureRow Is Nothing OrElse PictureRow.RowState = DataRowState.Deleted OrElse PictureRow.RowState = DataRowState.Detached Then
                    Throw New ApplicationException("AddThumb: Invalid Picturerow!")
                End If
                ' Unless blnDontFill is set, thumbnails already stored for this picture are loaded
                ' first, so the search below can find them.
                If Not blnDontFill Then FillThumbs(PictureRow.ID, Nothing)

                ' An existing thumbnail of the same size gets its image replaced in place instead
                ' of receiving a second row.
                If Not blnDontSearch Then
                    For Each thr1 As ThumbsRow In PictureRow.GetThumbsRows
                        If thr1.AbsSize = Size Then
                            thr = thr1
                            thr.Thumb = clsGrafics.ImageToByte(Img)
                            Exit For
                        End If
                    Next
                End If
                ' A new row is added only when no same-size thumbnail was found or searching was
                ' skipped.
                If thr Is Nothing Then
                    Dim a As Integer
                    ' Up to five attempts are made. If all fail, the last error goes to the
                    ' handler below and Nothing is returned.
                    Do
                        Try
                            thr = Thumbs.AddThumbsRow(getNextMaxThumbID(Nothing), PictureRow, Size, clsGrafics.ImageToByte(Img))
                            Exit Do
                        Catch ex As Exception
                            a += 1
                            If a < 5 Then Continue Do Else Throw
                        End Try
                        Exit Do
                    Loop
                End If
                ' ThumbsFast is set on both reused and new rows.
                thr.ThumbsFast = blnThumbsFast

                row(0) = thr
                ' The write uses only the caller's DTrans; no transaction is begun here.
                UpdateDTThumbs(DTrans, row, True)
            End If
        Catch ex As Exception
            ' Errors are handled here. thr is not cleared, so a row created before a failed write
            ' is still returned; a Nothing Img returns Nothing.
            clsErrorHandling.HandleError(ex, "dsPP.AddThumb")
        Finally
            _Sem.Release()
        End Try
        Return thr
    End Function
End Class
