' Loads rows from the SQLite database behind ConPP into this typed dataset's tables, scoped either
' by a folder path prefix, by one picture, or by a category. Each loader opens ConPP only when it
' is closed and closes it in Finally only if it opened it, so a caller holding the connection open
' keeps it open. The folder and picture loaders also hold _Initializing at True while they fill.
' When a Fill hits a ConstraintException, the thumb and link loaders remove duplicate or orphaned
' rows, write the change back through UpdateDTThumbs or UpdateDTCatOPics, and then switch
' constraint checking back on.
Imports LibBrabeTro

Partial Public Class dsPP
    Inherits System.Data.DataSet

    ''' <summary>
    ''' ParentFolder becomes a LIKE prefix. For example "C:\Pics" becomes "C:\Pics%", which matches
    ''' "C:\Pics\a.jpg" and also any path that merely starts with that text. DTrans is only attached
    ''' to the commands. blnInitFav adds the whole FavFolder and Favorites tables.
    ''' </summary>
    Public Sub FilldsPPT(ByVal ParentFolder As String, Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing, Optional ByVal blnInitFav As Boolean = False)

        ' Set only when this call opened ConPP, so Finally never closes a connection the caller
        ' opened.
        Dim blnNeedToCloseConnection As Boolean

        ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Start Folder: " & ParentFolder

        ' The same pattern value feeds every query below, so all four tables are scoped to one
        ' folder prefix.
        ParentFolder = ParentFolder & "%"
        ' Stays True through every fill, and Finally resets it even when an exception escapes.
        _Initializing = True

        Dim SQLQueryString As String

        Dim xParameter As SQLite.SQLiteParameter
        Dim iErrorcount As Integer
        Dim rRow As DataRow
        Try

            DataSetName = "dsPP"

            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnNeedToCloseConnection = True
            End If

            'Fill Pictures First
            '***********************************************************
            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Pictures"
            ' Pictures come first, selected by file path prefix rather than through
            ' ParentCategories like the tables that follow.
            SQLQueryString = "Select * FROM Pictures WHERE File LIKE ? "
            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Pictures Create Command"
            Using xCmdPictures = New SQLite.SQLiteCommand(SQLQueryString, ConPP)
                xCmdPictures.Transaction = DTrans
                '*****************************************************
                ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Pictures Add Parameter"
                ' The query uses a positional ?, so the value is bound by order and the parameter
                ' name is only a label.
                xParameter = xCmdPictures.Parameters.Add("@File", DbType.StringFixedLength, 255)
                xParameter.Direction = ParameterDirection.Input
                xParameter.Value = ParentFolder
                '***************************************************************
                ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Pictures Create Adapter"
                Using xAdapterPictures = New SQLite.SQLiteDataAdapter(xCmdPictures)
                    ' Fill adds these rows to whatever the Pictures table already holds. Rows
                    ' sharing a primary key are refreshed rather than duplicated.
                    xAdapterPictures.Fill(Me, "Pictures")
                End Using
            End Using
            '***************************************************************
            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Categories"
            ' Picks categories that have at least one ParentCategories row whose Folder matches
            ' the prefix.
            SQLQueryString = "Select * FROM Categories " &
                "WHERE ID IN (Select CategoryID " &
                "FROM ParentCategories " &
                "WHERE Folder LIKE ?)"
            Using xCmdCategories = New SQLite.SQLiteCommand(SQLQueryString, ConPP)
                xCmdCategories.Transaction = DTrans
                xParameter = xCmdCategories.Parameters.Add("@Folder", DbType.StringFixedLength, 255)
                xParameter.Direction = ParameterDirection.Input
                xParameter.Value = ParentFolder
                '*************************************************************************
                Using xAdapterCategories = New SQLite.SQLiteDataAdapter(xCmdCategories)
                    xAdapterCategories.Fill(Me, "Categories")
                End Using
            End Using
            '************************************************************************
            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill CatOPics"
            ' Picks the link rows for those same categories, so a link can name a picture whose
            ' file lies outside the folder prefix.
            SQLQueryString =
            "Select * FROM CategoriesOfPictures " &
                "WHERE CategoryID IN (Select CategoryID " &
                                     "FROM ParentCategories " &
                                     "WHERE Folder LIKE ?)"
            Using xCmdCatOPics = New SQLite.SQLiteCommand(SQLQueryString, ConPP)
                xCmdCatOPics.Transaction = DTrans
                xParameter = xCmdCatOPics.Parameters.Add("@Folder", DbType.StringFixedLength, 255)
                xParameter.Direction = ParameterDirection.Input
                xParameter.Value = ParentFolder
                Using xAdapterCatOPics = New SQLite.SQLiteDataAdapter(xCmdCatOPics)
                    xAdapterCatOPics.Fill(Me, "CategoriesOfPictures")
                End Using
            End Using
            '*****************************************************************
            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill ParentCategories"
            ' The join only supplies the sort. Rows arrive ordered by category name, and only
            ' ParentCategories columns are returned.
            SQLQueryString =
            "Select ParentCategories.* FROM ParentCategories " &
                "INNER JOIN Categories " &
                "ON Categories.ID = ParentCategories.CategoryID " &
                "WHERE ParentCategories.Folder LIKE ? " &
                "ORDER BY Categories.Name"
            Using xCmdParentCategories = New SQLite.SQLiteCommand(SQLQueryString, ConPP)
                xCmdParentCategories.Transaction = DTrans
                ' Although this parameter is labelled @CategoryID, it carries the folder pattern
                ' into the single positional ?.
                xParameter = xCmdParentCategories.Parameters.Add("@CategoryID", DbType.StringFixedLength, 255)
                xParameter.Direction = ParameterDirection.Input
                xParameter.Value = ParentFolder
                Using xAdapterParentCategories = New SQLite.SQLiteDataAdapter(xCmdParentCategories)
                    ' Retries the fill at most three times. Each ConstraintException runs
                    ' RemoveNonExistentEntrysFROMParentCategories and drops the local rows for
                    ' this folder. The second and third failures also run
                    ' RemoveDoubleEntriesFromParentCategories. The third failure then throws.
                    Do
                        Try
                            xAdapterParentCategories.Fill(Me, "ParentCategories")
                            Exit Do
                        Catch ex As System.Data.ConstraintException
                            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill ParentCategories Constraintexception"
                            Call RemoveNonExistentEntrysFROMParentCategories()
                            iErrorcount += 1
                            'Brute force
                            For Each rRow In ParentCategories.Select("Folder LIKE " & LibBrabeTro.clsTools.MakeFitForQuerySelectP(ParentFolder))
                                ParentCategories.Rows.Remove(rRow)
                            Next

                            ' A count of 1 retries straight away. A count of 2 retries after
                            ' removing doubles. A count of 3 falls through to the throw.
                            If iErrorcount < 2 Then
                                Continue Do
                            Else
                                Call RemoveDoubleEntriesFromParentCategories()
                                If iErrorcount < 3 Then Continue Do
                            End If

                            ' This exception is caught by the outer Catch below and wrapped a
                            ' second time.
                            Throw New ApplicationException("clsDBPP.FilldsPPTFolder Error!", ex)
                            '**************************
                        End Try
                    Loop
                End Using
            End Using

            ' The favourites tables are loaded whole, with no folder filter.
            If blnInitFav Then
                ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill FavFolder"
                'Load Favourites Folder Folder
                Using xAdapter = New SQLite.SQLiteDataAdapter("Select * FROM FavFolder", ConPP)
                    xAdapter.SelectCommand.Transaction = DTrans
                    xAdapter.Fill(Me, "FavFolder")
                End Using
                ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Favorites"
                'Load Favourites Pics
                Using xAdapter = New SQLite.SQLiteDataAdapter("Select * FROM Favorites", ConPP)
                    xAdapter.SelectCommand.Transaction = DTrans
                    xAdapter.Fill(Me, "Favorites")
                End Using
            End If

        Catch ex As Exception
            ' Every failure, including the retry give-up above, reaches the caller as an
            ' ApplicationException with the original as InnerException.
            Throw New ApplicationException("clsDBPP.FilldsPPTFolderError!", ex)
        Finally
            If blnNeedToCloseConnection Then
                ConPP.Close()
            End If
            _Initializing = False
        End Try

    End Sub

    ''' <summary>
    ''' Loads all Thumbs rows of one picture. The command, parameter and adapter are Static locals,
    ''' created on the first call for this instance and reused afterwards.
    ''' </summary>
    Public Sub FillThumbs(ByVal PictureID As Long, Optional ByRef DTRANS As SQLite.SQLiteTransaction = Nothing)

        Dim blnNeedToCloseConnection As Boolean

        ' With an initial count of 1, only one caller at a time gets past WaitOne on this
        ' instance. The maximum only limits how high Release may raise the count.
        Static gSemaphore As New System.Threading.Semaphore(1, ClsGlobal.gmaxThreadCount + 2)

        ' Built once with the ConPP object current at the first call. Later calls only swap its
        ' transaction and parameter value.
        Static gCmd_FillThumbsByID As New SQLite.SQLiteCommand("Select * FROM Thumbs WHERE PictureID = ?", ConPP)

        ' Taken before the Try, so the Release in Finally runs only after the semaphore was
        ' actually acquired.
        gSemaphore.WaitOne()

        ClsGlobal.gStatus = "clsDBPP.FillThumbs Start"
        Try

            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnNeedToCloseConnection = True
            End If

            ' Reassigned on every call, so a call without DTRANS clears a transaction left by an
            ' earlier call.
            gCmd_FillThumbsByID.Transaction = DTRANS

            Static xParameterThumbsByID As SQLite.SQLiteParameter

            ' The parameter is added only once. Adding it on every call would stack extra
            ' parameters on the shared command.
            If xParameterThumbsByID Is Nothing Then
                xParameterThumbsByID = gCmd_FillThumbsByID.Parameters.Add("@CPictureID", DbType.Int64, 8)
                xParameterThumbsByID.Direction = ParameterDirection.Input
            End If

            xParameterThumbsByID.Value = PictureID

            Static gAdapterThumbsByID As New SQLite.SQLiteDataAdapter(gCmd_FillThumbsByID)

            Try
                ' On a ConstraintException, rows of this picture that repeat an AbsSize are
                ' deleted. For example, sizes 100, 200, 100 keep the first two rows and delete the
                ' third.
                gAdapterThumbsByID.Fill(Me, "Thumbs")
            Catch ex As System.Data.ConstraintException
                'delete double entries
                Dim rowsFound As DataRow()
                Dim rowfound As DataRow
                ' Starts empty, so GetUpperBound(0) is -1 and the first ReDim Preserve creates a
                ' single slot at index 0.
                Dim EntrysAlreadyFound() As Long = New Long() {}
                Dim ThumbsrowFound As ThumbsRow

                rowsFound = Thumbs.Select("PictureID = " & PictureID)

                For Each rowfound In rowsFound
                    ThumbsrowFound = rowfound
                    If Array.IndexOf(EntrysAlreadyFound, ThumbsrowFound.AbsSize) <> -1 Then

                        rowfound.Delete()

                    Else
                        'not found in array
                        ReDim Preserve EntrysAlreadyFound(EntrysAlreadyFound.GetUpperBound(0) + 1)
                        EntrysAlreadyFound(EntrysAlreadyFound.GetUpperBound(0)) = ThumbsrowFound.AbsSize

                    End If

                Next

                ' Writes the deletions back. A False result aborts with the original
                ' ConstraintException attached.
                If UpdateDTThumbs(DTRANS, rowsFound, True) = False Then
                    Throw New ApplicationException("No double entries could be deleted!", ex)
                End If

                ' Setting this to True re-validates the whole dataset, so any violation still left
                ' surfaces here as a new ConstraintException.
                EnforceConstraints = True
            End Try
        Finally
            If blnNeedToCloseConnection Then
                ConPP.Close()
            End If
            ' Released in Finally, so an exception cannot leave the next caller blocked.
            gSemaphore.Release()
        End Try

        ' Only reached on a normal exit, because exceptions skip this line.
        ClsGlobal.gStatus = "clsDBPP.FillThumbs Finished"
    End Sub

    ''' <summary>
    ''' Loads every thumb of every picture linked to the category, using Static command, parameter
    ''' and adapter like FillThumbs but without the semaphore.
    ''' </summary>
    Public Sub FillThumbsByCategoryID(ByVal CategoryID As Long, Optional ByRef DTRANS As SQLite.SQLiteTransaction = Nothing)

        Static gCmd_FillThumbsByCategoryID As New SQLite.SQLiteCommand("Select * FROM Thumbs WHERE PictureID IN (Select ID FROM Pictures WHERE ID IN (Select PictureID FROM CategoriesOfPictures WHERE CategoryID = ?))", ConPP)

        ' The transaction and parameter are set before the Try, so ConPP is not opened until they
        ' are in place.
        gCmd_FillThumbsByCategoryID.Transaction = DTRANS
        'Parameter

        Static xParameterThumbsByCatID As SQLite.SQLiteParameter

        If xParameterThumbsByCatID Is Nothing Then
            xParameterThumbsByCatID = gCmd_FillThumbsByCategoryID.Parameters.Add("@CategoryID", DbType.Int64, 8)
            xParameterThumbsByCatID.Direction = ParameterDirection.Input
        End If

        xParameterThumbsByCatID.Value = CategoryID

        Static gAdapterThumbsByCatID As New SQLite.SQLiteDataAdapter(gCmd_FillThumbsByCategoryID)

        Dim blnNeedToCloseConnection As Boolean

        Try

            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnNeedToCloseConnection = True
            End If

            ' New rows merge into the existing Thumbs table, so the deduplication below also sees
            ' thumbs from earlier loads.
            gAdapterThumbsByCatID.Fill(Me, "Thumbs")

        Catch ex As System.Data.ConstraintException
            Dim alreadyfound As Specialized.StringCollection
            'delete double entries
            Dim rowsFound As DataRow()
            Dim rowfound As DataRow
            Dim ThumbsrowFound As ThumbsRow
            Dim EntrysAlreadyFound(,,) As Long

            ' Deduplicates across the whole Thumbs table, not just this category. The key is
            ' PictureID/AbsSize, for example "12/200", and the first row with a key wins.
            rowsFound = Thumbs.Select()

            ReDim EntrysAlreadyFound(rowsFound.GetUpperBound(0), 0, -1)
            ' Holds the PictureID/AbsSize keys seen so far. Contains scans the collection, so each
            ' check grows with the number of rows.
            alreadyfound = New System.Collections.Specialized.StringCollection

            For Each rowfound In rowsFound
                ThumbsrowFound = rowfound
                If alreadyfound.Contains(ThumbsrowFound.PictureID & "/" & ThumbsrowFound.AbsSize) Then

                    rowfound.Delete()

                Else
                    'not found in array
                    alreadyfound.Add(ThumbsrowFound.PictureID & "/" & ThumbsrowFound.AbsSize)
                End If

            Next

            ' All rows are handed over, and only the deleted ones have changes to write. A False
            ' result throws with the original exception attached.
            If UpdateDTThumbs(DTRANS, rowsFound, True) = False Then
                Throw New ApplicationException("No double entries could be deleted!", ex)
            End If

            ' Re-enables and rechecks constraints across the dataset after the write-back.
            EnforceConstraints = True
        Finally
            If blnNeedToCloseConnection Then ConPP.Close()
        End Try
    End Sub

    Public Function FilldsPPTBYPictureID(ByVal PictureID As Long, Optional ByVal blnDontFillThumbs As Boolean = False, Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing) As dsPP.PicturesRow
        '************************************
        'Loads dsPPT with stuff needed to open a picture ByID
        'Don't keep the connection open after calling this sub in order to
        'enable writing to the database.
        '************************************
        Dim ProcName As String = "clsDBPP.FilldsPPTByPictureID"
        ' Set only when this call opened ConPP, so Finally leaves a caller's open connection
        ' alone.
        Dim blnNeedToCloseConnection As Boolean
        Dim xParameter As SQLite.SQLiteParameter

        ClsGlobal.gStatus = ProcName & " Start"
        'Open Connection
        '******************************************************************
        _Initializing = True
        Try
            '*******************
            DataSetName = "dsPP"
            '***********************************
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnNeedToCloseConnection = True
            End If

            Dim SQLQueryString As String

            'Pictures
            SQLQueryString = "Select * FROM Pictures WHERE ID = ? "
            Using xCmdPictures = New SQLite.SQLiteCommand(SQLQueryString, ConPP)
                xCmdPictures.Transaction = DTrans
                xParameter = xCmdPictures.Parameters.Add("@ID", DbType.Int32, 4)
                xParameter.Direction = ParameterDirection.Input
                xParameter.Value = PictureID
                Using xAdapterPictures = New SQLite.SQLiteDataAdapter(xCmdPictures)
                    xAdapterPictures.Fill(Me, "Pictures")
                End Using
            End Using
            ClsGlobal.gStatus = ProcName & " Finished Fill Pictures"

            'Fill Categories of the Picture
            SQLQueryString = "Select * FROM Categories " & _
                "WHERE ID IN (Select CategoryID " & _
                "FROM CategoriesOfPictures " & _
                "WHERE PictureID = ?) " & _
                "OR ID IN (Select ParentCategoryID FROM ParentCategories WHERE CategoryID IN (SELECT CategoryID FROM CategoriesOfPictures WHERE PictureID = ?))"
            ' The two positional ? markers are bound in the order the parameters are added, and
            ' both carry PictureID. The second selects parent categories of the picture's own
            ' categories.
            Using xCmdCategories = New SQLite.SQLiteCommand(SQLQueryString, ConPP)
                xCmdCategories.Transaction = DTrans
                xParameter = xCmdCategories.Parameters.Add("@PictureID", DbType.Int64, 8)
                xParameter.Direction = ParameterDirection.Input
                xParameter.Value = PictureID
                xParameter = xCmdCategories.Parameters.Add("@PictureID2", DbType.Int64, 8)
                xParameter.Direction = ParameterDirection.Input
                xParameter.Value = PictureID
                Using xAdapterCategories = New SQLite.SQLiteDataAdapter(xCmdCategories)
                    ClsGlobal.gStatus = ProcName & " Start Fill Categories"
                    xAdapterCategories.Fill(Me, "Categories")
                End Using
            End Using
            ClsGlobal.gStatus = ProcName & " Finished Fill Categories"

            SQLQueryString = "Select * FROM CategoriesOfPictures " & _
                "WHERE PictureID = ?"
            Using xCmdCategoriesOfPics = New SQLite.SQLiteCommand(SQLQueryString, ConPP)
                xCmdCategoriesOfPics.Transaction = DTrans
                xParameter = xCmdCategoriesOfPics.Parameters.Add("@PictureID", DbType.Int32, 4)
                xParameter.Direction = ParameterDirection.Input
                xParameter.Value = PictureID
                Using xAdapterCategoriesOfPics = New SQLite.SQLiteDataAdapter(xCmdCategoriesOfPics)
                    ClsGlobal.gStatus = ProcName & " Start Fill CatOPics"
                    ' On a ConstraintException, link rows whose category or picture row is missing
                    ' from the dataset are deleted first, then doubles are removed, and then the
                    ' change is written back.
                    Try
                        xAdapterCategoriesOfPics.Fill(Me, "CategoriesOfPictures")
                    Catch ex As System.Data.ConstraintException
                        Dim OneCategoryRow As dsPP.CategoriesOfPicturesRow
                        For Each OneCategoryRow In CategoriesOfPictures
                            ' These relation accessors return Nothing when the parent row is not
                            ' loaded in this dataset.
                            If OneCategoryRow.CategoriesRow Is Nothing OrElse OneCategoryRow.PicturesRow Is Nothing Then
                                OneCategoryRow.Delete()
                            End If
                        Next
                        'removes double entries
                        Call DeleteDoubleEntriesFromCatOPics(DTrans)
                        'needed to do a painfull heritage removal task.
                        Call UpdateDTCatOPics(DTrans, Nothing, True)
                        ' Re-validates the whole dataset, so leftover violations raise a new
                        ' ConstraintException, which the outer Catch handles.
                        EnforceConstraints = True
                    End Try
                End Using
            End Using

            'Parent Categories
            '***********************************************************************
            SQLQueryString = "Select * FROM ParentCategories " & _
                "WHERE CategoryID IN (SELECT CategoryID " & _
                "FROM CategoriesOfPictures " & _
                "WHERE PictureID = ?)"
            Using xCmdParentCategories = New SQLite.SQLiteCommand(SQLQueryString, ConPP)
                xCmdParentCategories.Transaction = DTrans
                xParameter = xCmdParentCategories.Parameters.Add("@PictureID", DbType.Int32, 4)
                xParameter.Direction = ParameterDirection.Input
                xParameter.Value = PictureID
                Using xAdapterParentCategories = New SQLite.SQLiteDataAdapter(xCmdParentCategories)
                    ClsGlobal.gStatus = " Start Fill ParentCategories"
                    Try
                        ' A failure here is passed to HandleError and loading goes on with Thumbs,
                        ' so the picture can still be returned.
                        xAdapterParentCategories.Fill(Me, "ParentCategories")
                    Catch ex As Exception
                        LibBrabeTro.clsErrorHandling.HandleError(ex, "")
                    End Try
                End Using
            End Using

            '***********************************************************************

            If blnDontFillThumbs = False Then

                '***********************************************************
                'Thumbs
                SQLQueryString = "Select * FROM Thumbs where PictureID = ?"
                ' Skipped when blnDontFillThumbs is True, for example when the caller loads thumbs
                ' separately through FillThumbs.
                Using xCmdThumbs = New SQLite.SQLiteCommand(SQLQueryString, ConPP)
                    xCmdThumbs.Transaction = DTrans
                    xParameter = xCmdThumbs.Parameters.Add("@PictureID", DbType.Int32, 4)
                    xParameter.Direction = ParameterDirection.Input
                    xParameter.Value = PictureID
                    Using xAdapterThumbs = New SQLite.SQLiteDataAdapter(xCmdThumbs)
                        ClsGlobal.gStatus = ProcName & " Start Fill Thumbs"
                        xAdapterThumbs.Fill(Me, "Thumbs")
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' The exception is handled and not rethrown, so the function still goes on to return
            ' whatever Pictures row was loaded.
            LibBrabeTro.clsErrorHandling.HandleError(ex, "dsPP.FillDSPPTByPictureID")
        Finally
            '###########################################################
            If blnNeedToCloseConnection Then
                ConPP.Close()
            End If
            ' Reset even after a failure, because the Catch above does not end the function.
            _Initializing = False
        End Try
        ' The return that follows gives Nothing when no Pictures row with this ID ended up in the
        ' table, for instance when the Pictures fill failed.
        ClsGlobal.gStatus = ProcName & " Finished"


        '*****************************************************************
        Return Pictures.FindByID(PictureID)
    End Function
End Class
