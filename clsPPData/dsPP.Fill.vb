' Loads rows from the SQLite connection ConPP into the typed tables of this dsPP dataset, and
' renames a folder across the stored picture and category paths. Most methods open ConPP only when
' it is closed and close it only if they opened it, so they can run nested inside one another or
' inside a caller's open connection. An optional SQLiteTransaction is passed down to each command
' so that reads see uncommitted changes. The two FilldsPPT overloads fill Pictures,
' CategoriesOfPictures, Categories, ParentCategories, Thumbs and the favorites tables for one
' category or one parent category. When CategoriesOfPictures or ParentCategories hit a
' ConstraintException, the in-memory tables are repaired and the load is retried.
Imports System.Data.SQLite
Imports LibBrabeTro

Partial Public Class dsPP
    Inherits Global.System.Data.DataSet

    ''' <summary>
    ''' Merges the database rows whose File column equals File into the Pictures table, then returns
    ''' the first matching in-memory row, or Nothing if there is none; on any error the exception
    ''' goes to clsErrorHandling and Nothing is returned.
    ''' </summary>
    Public Function FillDTPicturesByFile(ByVal File As String, Optional ByRef DTrans As SQLiteTransaction = Nothing) As dsPP.PicturesRow
        ' A Static local in an instance method gives one semaphore per dsPP instance that lives
        ' across calls; it starts with one free slot, so only one thread at a time runs the body,
        ' and the outer Finally releases it on every path.
        Static t As New Threading.Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
        Dim boolDisposeConn As Boolean
        Dim DTAdapt As SQLiteDataAdapter
        Dim cmd As SQLiteCommand
        Dim param As SQLiteParameter
        Dim sSQL As String
        Dim ROws() As DataRow
        Try
            t.WaitOne()
            ClsGlobal.gStatus = "clsDBPP.FillDTPicturesByFile Start"

            sSQL = "Select * FROM Pictures WHERE File = ?"
            Try
                ' The connection is closed in the inner Finally only when this call opened it, so
                ' a caller's open connection stays open.
                If ConPP.State = ConnectionState.Closed Then
                    ConPP.Open()
                    boolDisposeConn = True
                End If
                cmd = New SQLiteCommand(sSQL, ConPP)
                Try
                    ' The SQL uses a positional ? placeholder, so the value binds by the
                    ' parameter's position and not by the name "@File".
                    param = cmd.Parameters.Add("@File", DbType.String, 0)
                    param.Direction = ParameterDirection.Input
                    param.Value = File
                    ' A Nothing transaction simply runs the command outside any transaction.
                    cmd.Transaction = DTrans
                    DTAdapt = New SQLiteDataAdapter(cmd)
                    Try
                        DTAdapt.Fill(Me, "Pictures")
                    Finally
                        If DTAdapt IsNot Nothing Then
                            DirectCast(DTAdapt, IDisposable).Dispose()
                        End If
                    End Try
                Finally
                    If cmd IsNot Nothing Then
                        DirectCast(cmd, IDisposable).Dispose()
                    End If
                End Try
                ' This searches the whole in-memory Pictures table rather than the rows just read,
                ' so a matching row loaded by an earlier call is also found;
                ' clsTools.MakeFitForQueryP builds the literal for the DataTable filter
                ' expression.
                ROws = Pictures.Select("File = " & clsTools.MakeFitForQueryP(File, True))
                ' GetUpperBound(0) is -1 for an empty array, so this branch means at least one row
                ' matched.
                If ROws.GetUpperBound(0) > -1 Then
                    Return DirectCast(ROws(0), PicturesRow)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "dsPP.FillDTPicturesByFile")
                Return Nothing
            Finally
                If boolDisposeConn Then ConPP.Close()
            End Try
        Finally
            t.Release()
        End Try
    End Function

    '''  --------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Fills Categories of Pictures for a given Category to DTCategoriesOfPictures
    ''' </summary>
    ''' <param name="CategoryID">Category from Table categories</param>
    '''  --------------------------------------------------------------------------------------------
    Friend Sub FillCatOPics(ByVal CategoryID As Int64, Optional ByRef Dtrans As SQLiteTransaction = Nothing)
        ' Unlike the other loaders, this does not open ConPP itself; the data adapter opens and
        ' closes a closed connection around Fill on its own.
        Dim cmd As SQLiteCommand
        Dim sSQL As String
        ' Any negative CategoryID loads every CategoriesOfPictures row; zero and above filter on
        ' that one category.
        If CategoryID >= 0 Then
            sSQL = "Select * FROM CategoriesOfPictures WHERE CategoryID = ?"
        Else
            sSQL = "Select * FROM CategoriesOfPictures"
        End If
        cmd = New SQLiteCommand(sSQL, ConPP)
        Dim param As SQLiteParameter
        Try
            cmd.Transaction = Dtrans
            If CategoryID >= 0 Then
                param = cmd.Parameters.Add("@CategoryID", DbType.Int64, 8)
                param.Direction = ParameterDirection.Input
                param.Value = CategoryID
            End If
            Using DTAdapt As New SQLiteDataAdapter(cmd)
                DTAdapt.Fill(Me, "CategoriesOfPictures")
            End Using
        Finally
            If cmd IsNot Nothing Then
                DirectCast(cmd, IDisposable).Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites OldFolder to NewFolder in Pictures.File and ParentCategories.Folder inside one
    ''' transaction, then reloads via the FilldsPPT overload that takes a folder string. If the
    ''' caller supplies no transaction, this method owns one: it commits on success, rolls back and
    ''' rethrows on failure, and always disposes it.
    ''' </summary>
    Public Function ChangeFolderInDatabase(ByVal OldFolder As String, ByVal NewFolder As String, Optional ByRef Dtrans As SQLiteTransaction = Nothing) As Integer
        Dim ret As Integer
        Dim sSQL As String
        Dim boolDisp As Boolean
        Dim boolDisposeConn As Boolean
        ' Empty or Nothing folders are refused before any connection or transaction is touched.
        If String.IsNullOrEmpty(OldFolder) OrElse String.IsNullOrEmpty(NewFolder) Then
            Throw New ApplicationException("Folder must not be empty!")
        End If

        If ConPP.State = ConnectionState.Closed Then
            ConPP.Open()
            boolDisposeConn = True
        End If
        ' Dtrans is ByRef, so a caller that passed Nothing gets Nothing back after the Finally
        ' disposes the transaction created here.
        If Dtrans Is Nothing Then
            Dtrans = ConPP.BeginTransaction
            boolDisp = True
        End If
        Try
            Try
                ' LIKE with a trailing separator and % selects every path inside OldFolder, and
                ' REPLACE then substitutes OldFolder wherever it occurs in that path. Example:
                ' with OldFolder "C:\A" and NewFolder "D:\B", "C:\A\x.jpg" becomes "D:\B\x.jpg".
                Dim sPrefix As String = If(OldFolder.EndsWith(IO.Path.DirectorySeparatorChar), OldFolder, OldFolder & IO.Path.DirectorySeparatorChar)
                ' Because sPrefix always ends in the separator, OldFolder "C:\A" gives the pattern
                ' "C:\A\%", so "C:\AB\y.jpg" is not matched.
                sSQL = "Update Pictures " & _
                        " Set File = REPLACE(File," & _
                        clsTools.MakeFitForQueryP(OldFolder, True) & "," & clsTools.MakeFitForQueryP(NewFolder, True) & ")" & _
                        " WHERE File LIKE " & clsTools.MakeFitForQueryP(sPrefix & "%", True)
                ' The result of this Pictures update is overwritten below, so the method returns
                ' what ExecuteCommand gives for the ParentCategories update.
                ret = ExecuteCommand(sSQL, Dtrans)
                ' ParentCategories also matches a Folder equal to OldFolder itself, because a
                ' category can point at the folder directly and not only at a path inside it.
                sSQL = "Update ParentCategories " & _
                        " Set Folder = REPLACE(Folder," & _
                        clsTools.MakeFitForQueryP(OldFolder, True) & "," & clsTools.MakeFitForQueryP(NewFolder, True) & ")" & _
                        " WHERE Folder = " & clsTools.MakeFitForQueryP(OldFolder, True) & _
                        " OR Folder LIKE " & clsTools.MakeFitForQueryP(sPrefix & "%", True)
                ret = ExecuteCommand(sSQL, Dtrans)
                ' The reload runs on the same transaction, so it already sees the renamed, still
                ' uncommitted paths.
                FilldsPPT(NewFolder, Dtrans, False)

                ' A transaction passed in by the caller is neither committed nor rolled back here;
                ' the caller decides.
                If boolDisp Then Dtrans.Commit()
            Catch ex As Exception
                If boolDisp Then Dtrans.Rollback()
                Throw ex
            End Try
        Finally
            If boolDisposeConn Then ConPP.Close()
            ' Only a transaction created by this call is disposed, and the ByRef argument is
            ' cleared so it is not reused.
            If boolDisp Then
                Dtrans.Dispose()
                Dtrans = Nothing
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns the ParentCategories row whose ID equals ParentCategoryID, followed by the chain of
    ''' its ancestor rows that GetParentsOfPcat appends.
    ''' </summary>
    Public Function GetParentCategoriesRowsOfParentCategoryID(ByVal ParentCategoryID As Int64) As DataTable
        ' The Int64 argument is concatenated as a number, so the SQL text holds only digits and an
        ' optional minus sign.
        Dim sSql As String = "Select * FROM ParentCategories WHERE ID = " & ParentCategoryID
        ClsGlobal.gStatus = "clsDBPP.GetParentCategoriesRowsOfParenCategoryID qry: " & sSql
        Dim dt As DataTable = GetDataTable(sSql)
        GetParentsOfPcat(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Walks up the hierarchy by appending to dt the ParentCategories rows whose CategoryID equals
    ''' the ParentCategoryID of the row last appended, and recurses for as long as rows keep being
    ''' added.
    ''' </summary>
    Private Sub GetParentsOfPcat(ByRef dt As DataTable)
        If dt.Rows.Count > 0 Then
            ' Only the last row is followed, so when a category has several parent rows, just the
            ' final one returned continues the chain; CInt throws OverflowException for IDs beyond
            ' the Int32 range.
            Dim Par As Int32 = CInt(dt.Rows(dt.Rows.Count - 1).Item("ParentCategoryID"))
            ' If dt already holds a row for this parent, the walk stops here, which ends cycles
            ' such as 3 to 7 to 3.
            Dim ROws() As DataRow = dt.Select("CategoryID = " & Par)
            If ROws.GetUpperBound(0) = -1 Then
                Dim sSql As String = "Select * FROM ParentCategories WHERE CategoryID = " & Par
                ClsGlobal.gStatus = "clsDBPP.GetParentsOfCatqry: " & sSql
                Dim iCountBefore As Integer = dt.Rows.Count
                ' GetDataTable with dt as the third argument appends into dt, which is why the row
                ' count taken just before is compared afterwards.
                GetDataTable(sSql, , dt)
                ' Example: starting row CategoryID 10 with parent 3 loads the row for CategoryID 3
                ' with parent 1, then the row for 1 with parent 1, where the walk stops because a
                ' row that is its own parent marks the top.
                If dt.Rows.Count > iCountBefore AndAlso CInt(dt.Rows(dt.Rows.Count - 1).Item("ParentCategoryID")) <> CInt(dt.Rows(dt.Rows.Count - 1).Item("CategoryID")) Then
                    GetParentsOfPcat(dt)
                End If
            End If
        End If
    End Sub

    '''  --------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Fills Pictures and Categories of Pictures of a given Category for a Grid(Thumbview)
    ''' </summary>
    ''' <param name="CategoryRow">Category </param>
    '''  --------------------------------------------------------------------------------------------
    Public Sub FilldsPPT(ByVal CategoryRow As CategoriesRow, Optional ByRef DTrans As SQLiteTransaction = Nothing, Optional ByVal blnInitFav As Boolean = False, Optional ByVal blnDontFillPictures As Boolean = False, Optional ByVal blnFillThumbs As Boolean = False)
        ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Start Cat: " & CategoryRow.ID
        Dim CatID As Int64 = CategoryRow.ID
        Dim sSQL As String
        Dim sAddFav As String
        Dim param As SQLiteParameter
        Dim dtAdaptFF As SQLiteDataAdapter
        Dim dtAdaptFav As SQLiteDataAdapter
        Dim BoolDisposeConn As Boolean
        ' _Initializing stays True for the whole load and is reset in Finally, even when the load
        ' fails.
        _Initializing = True
        Try
            DataSetName = "dsPP"

            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                BoolDisposeConn = True
            End If
            If Not blnDontFillPictures Then
                'fill Pictures
                ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill Pictures"
                ' With blnInitFav, every favorite picture is loaded as well, whatever its
                ' category.
                sAddFav = If(blnInitFav, " OR ID IN (Select PictureID FROM Favorites)", "")
                sSQL = "Select * FROM Pictures WHERE ID IN (Select PictureID FROM CategoriesOfPictures WHERE CategoryID = ?)" & sAddFav
                ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill Pictures Create Command: " & sSQL
                Using cmd As New SQLiteCommand(sSQL, ConPP)
                    cmd.Transaction = DTrans
                    ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill Pictures Add Parameter"
                    param = cmd.Parameters.Add("@CategoryID", DbType.Int64, 8)
                    param.Direction = ParameterDirection.Input
                    param.Value = CatID
                    ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill Pictures Create Adapter"
                    Using DTAdapt As New SQLiteDataAdapter(cmd)
                        DTAdapt.Fill(Me, "Pictures")
                    End Using
                End Using

            End If
            If Not blnDontFillPictures Then
                ' Fill CatOPics
                ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill CatOPics"
                sSQL = "Select * FROM CategoriesOfPictures WHERE CategoryID = ?"
                Using cmd As New SQLiteCommand(sSQL, ConPP)
                    cmd.Transaction = DTrans
                    param = cmd.Parameters.Add("@CategoryID", DbType.Int64, 8)
                    param.Direction = ParameterDirection.Input
                    param.Value = CatID
                    Using dtAdapt As New SQLiteDataAdapter(cmd)
                        ' Fill may have merged some rows before the ConstraintException; the
                        ' handler deletes link rows whose Categories or Pictures parent is
                        ' missing, removes duplicates, writes the changes back through
                        ' UpdateDTCatOPics on the same transaction, and turns constraint checking
                        ' back on.
                        Try
                            dtAdapt.Fill(Me, "CategoriesOfPictures")
                        Catch ex As ConstraintException
                            For Each row As CategoriesOfPicturesRow In CategoriesOfPictures
                                If row.CategoriesRow Is Nothing OrElse row.PicturesRow Is Nothing Then
                                    row.Delete()
                                End If
                            Next
                            DeleteDoubleEntriesFromCatOPics(DTrans)
                            UpdateDTCatOPics(DTrans, Nothing, True)
                            EnforceConstraints = True
                        End Try
                    End Using
                End Using
            End If
            ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) FillThumbs"
            If blnFillThumbs Then
                ' Thumbs are loaded for the same pictures that the category's CategoriesOfPictures
                ' rows point to, even when blnDontFillPictures skipped loading them.
                sSQL = "Select * FROM Thumbs where PictureID IN (Select ID FROM Pictures WHERE ID IN (Select PictureID FROM CategoriesOfPictures WHERE CategoryID = ?))"
                Using cmd As New SQLiteCommand(sSQL, ConPP)
                    param = cmd.Parameters.Add("@CategoryID", DbType.Int64, 8)
                    param.Direction = ParameterDirection.Input
                    param.Value = CatID
                    Using dtAdaptThumbs As New SQLiteDataAdapter(cmd)
                        dtAdaptThumbs.Fill(Me, "Thumbs")
                    End Using
                End Using
            End If
            If blnInitFav Then
                ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill FavFolder"
                ' FavFolder and Favorites are read only while their tables are empty, so repeated
                ' calls do not reload them.
                If FavFolder.Rows.Count = 0 Then
                    dtAdaptFF = New SQLiteDataAdapter("Select * FROM FavFolder", ConPP)
                    Try
                        dtAdaptFF.SelectCommand.Transaction = DTrans
                        dtAdaptFF.Fill(Me, "FavFolder")
                    Finally
                        If dtAdaptFF IsNot Nothing Then
                            DirectCast(dtAdaptFF, IDisposable).Dispose()
                        End If
                    End Try
                End If

                If Favorites.Rows.Count = 0 Then
                    ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill Favorites"
                    dtAdaptFav = New SQLiteDataAdapter("Select * FROM Favorites", ConPP)
                    Try
                        dtAdaptFav.SelectCommand.Transaction = DTrans
                        dtAdaptFav.Fill(Me, "Favorites")
                    Finally
                        If dtAdaptFav IsNot Nothing Then
                            DirectCast(dtAdaptFav, IDisposable).Dispose()
                        End If

                    End Try
                End If
            End If
        Catch ex As Exception
            ' Every failure is rethrown wrapped with the original as InnerException, including the
            ' constraint recovery's own errors.
            Throw New ApplicationException("clsDBPP.FilldsPPT(CategoryRow) Error!", ex)

        Finally
            If BoolDisposeConn Then ConPP.Close()
            _Initializing = False
        End Try
    End Sub

    '''  --------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Fills Pictures and Categories of a given ParentCategory for a Grid(Thumbview)
    ''' </summary>
    ''' <param name="ParentCategoryID">ParentCategory ID of table Parentcategories</param>
    ''' <param name="ParentCategoryRow">ParentCategory Row of the dataset. Needed if Recurse = True. CategoriesRowByParentCatCat_Cat can be used to retrieve all Categories with Multiple Parents</param>
    ''' <param name="DTrans">Database-transaction</param>
    ''' <param name="Recurse">Recurse for Subparentcategories</param>
    ''' <param name="blnInitFav">Init the favorites</param>
    ''' <param name="blnDontFillPictures">Dont fill the pictures table</param>
    ''' <param name="blnFillThumbs">fill the thumbs table</param>
    '''  --------------------------------------------------------------------------------------------
    Public Sub FilldsPPT(ByVal ParentCategoryID As Int64, ByVal ParentCategoryRow As ParentCategoriesRow, _
                                            Optional ByRef DTrans As SQLiteTransaction = Nothing, _
                                            Optional ByVal Recurse As Boolean = False, _
                                            Optional ByRef InternalRecurse As Boolean = False, _
                                            Optional ByVal blnInitFav As Boolean = False, Optional ByVal blnDontFillPictures As Boolean = False, _
                                            Optional ByVal blnFillThumbs As Boolean = False)
        ' Static, so one list per dsPP instance is shared by the whole recursion; it records the
        ' parent category IDs already loaded and is reset only by the outermost call, the one with
        ' InternalRecurse False.
        Static ILoop As Collections.ObjectModel.Collection(Of Int64)
        Dim fail As Int32
        Dim sSQL As String
        Dim sAddFav As String
        Dim param As SQLiteParameter
        Dim dtAdaptFF As SQLiteDataAdapter
        Dim dtAdaptFav As SQLiteDataAdapter
        Dim BoolDisposeConn As Boolean
        ClsGlobal.gStatus = "clsDBPP.FilldsPPT Start PCat: " & ParentCategoryID
        _Initializing = True
        Try
            DataSetName = "dsPP"

            ' Nested recursive calls find the connection already open and leave it open, so only
            ' the outermost call that opened it closes it.
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                BoolDisposeConn = True
            End If
            If Not blnDontFillPictures Then
                'fill Pictures
                ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Pictures"
                sAddFav = If(blnInitFav, "OR ID IN (Select PictureID FROM Favorites)", "")
                ' Loads the pictures of every category directly under ParentCategoryID, one level
                ' deep; deeper levels come only from the recursion below.
                sSQL = "Select * FROM Pictures WHERE ID IN (Select PictureID FROM CategoriesOfPictures WHERE CategoryID IN (Select CategoryID FROM ParentCategories WHERE ParentCategoryID = ?)) " & sAddFav
                ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Pictures Create Command"
                Using cmd As New SQLiteCommand(sSQL, ConPP)
                    cmd.Transaction = DTrans
                    ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Pictures Add Parameter"
                    param = cmd.Parameters.Add("@CategoryID", DbType.Int32, 4)
                    param.Direction = ParameterDirection.Input
                    param.Value = ParentCategoryID
                    ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Pictures Create Adapter"
                    Using DTAdapt As New SQLiteDataAdapter(cmd)
                        DTAdapt.Fill(Me, "Pictures")
                    End Using
                End Using

            End If
            ' Fill Categories
            ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Categories"
            ' Categories are the child categories, those whose ParentCategories row names
            ' ParentCategoryID as parent.
            sSQL = "Select * FROM Categories WHERE ID IN (Select CategoryID FROM ParentCategories WHERE ParentCategoryID = ?)"

            Using cmd As New SQLiteCommand(sSQL, ConPP)
                cmd.Transaction = DTrans
                param = cmd.Parameters.Add("@CategoryID", DbType.Int32, 4)
                param.Direction = ParameterDirection.Input
                param.Value = ParentCategoryID
                Using dtAdaptCat As New SQLiteDataAdapter(cmd)
                    dtAdaptCat.Fill(Me, "Categories")
                End Using
            End Using

            If Not blnDontFillPictures Then
                'fill CatOPics
                ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill CatOPics"
                ' The same ConstraintException recovery as in the CategoryRow overload applies
                ' here.
                sSQL = "Select * FROM CategoriesOfPictures WHERE CategoryID IN (Select CategoryID FROM ParentCategories WHERE ParentCategoryID = ?)"

                Using cmd As New SQLiteCommand(sSQL, ConPP)
                    cmd.Transaction = DTrans
                    param = cmd.Parameters.Add("@CategoryID", DbType.Int32, 4)
                    param.Direction = ParameterDirection.Input
                    param.Value = ParentCategoryID

                    Using dtAdapt As New SQLiteDataAdapter(cmd)
                        Try
                            dtAdapt.Fill(Me, "CategoriesOfPictures")
                        Catch ex As ConstraintException
                            For Each row As CategoriesOfPicturesRow In CategoriesOfPictures
                                If row.CategoriesRow Is Nothing OrElse row.PicturesRow Is Nothing Then
                                    row.Delete()
                                End If
                            Next
                            DeleteDoubleEntriesFromCatOPics(DTrans)
                            UpdateDTCatOPics(DTrans, Nothing, True)
                            EnforceConstraints = True
                        End Try
                    End Using
                End Using
            End If
            ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill ParentCategories"
            ' Rows are ordered by category name, so the child links land in the table in
            ' alphabetical order.
            sSQL = "Select ParentCategories.* FROM ParentCategories INNER JOIN Categories ON Categories.ID = ParentCategories.CategoryID WHERE ParentCategories.ParentCategoryID = ? ORDER BY Categories.Name"
            Using cmd As New SQLiteCommand(sSQL, ConPP)
                cmd.Transaction = DTrans
                param = cmd.Parameters.Add("@CategoryID", DbType.Int32, 4)
                param.Direction = ParameterDirection.Input
                param.Value = ParentCategoryID

                Using dtAdaptPCat As New SQLiteDataAdapter(cmd)
                    ' At most three Fill attempts are made: a first failure retries after removing
                    ' entries not present in the database, a second also removes duplicate
                    ' entries, and a third removes duplicates and gives up without rethrowing.
                    Do
                        Try
                            dtAdaptPCat.Fill(Me, "ParentCategories")
                            Exit Do
                        Catch ex As ConstraintException
                            ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill ParentCategories Constraintexception"
                            RemoveNonExistentEntrysFROMParentCategories()
                            fail += 1
                            ' Rows for this parent that a failed Fill left behind are removed
                            ' before the next attempt.
                            For Each row As DataRow In ParentCategories.Select("ParentCategoryID = " & ParentCategoryID)
                                ParentCategories.Rows.Remove(row)
                            Next
                            If fail < 2 Then
                                'Try one more time
                            Else
                                RemoveDoubleEntriesFromParentCategories()
                                If fail >= 3 Then
                                    Exit Do
                                End If
                            End If
                        End Try
                    Loop

                End Using
            End Using
            If blnFillThumbs Then
                ClsGlobal.gStatus = "clsDBPP.FilldsPPT FillThumbs"
                sSQL = "Select * FROM Thumbs where PictureID IN (Select ID FROM Pictures WHERE ID IN (Select PictureID FROM CategoriesOfPictures WHERE CategoryID IN (Select CategoryID FROM ParentCategories WHERE ParentCategoryID = ?)))"
                Using cmd As New SQLiteCommand(sSQL, ConPP)
                    param = cmd.Parameters.Add("@CategoryID", DbType.Int32, 4)
                    param.Direction = ParameterDirection.Input
                    param.Value = ParentCategoryID
                    Using dtAdaptThumbs As New SQLiteDataAdapter(cmd)
                        dtAdaptThumbs.Fill(Me, "Thumbs")
                    End Using
                End Using
            End If
            If blnInitFav Then
                ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill FavFolder"
                If FavFolder.Rows.Count = 0 Then
                    dtAdaptFF = New SQLiteDataAdapter("Select * FROM FavFolder", ConPP)
                    Try
                        dtAdaptFF.SelectCommand.Transaction = DTrans
                        dtAdaptFF.Fill(Me, "FavFolder")
                    Finally
                        If dtAdaptFF IsNot Nothing Then
                            DirectCast(dtAdaptFF, IDisposable).Dispose()
                        End If

                    End Try
                End If
                If Favorites.Rows.Count = 0 Then
                    ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Favorites"
                    dtAdaptFav = New SQLiteDataAdapter("Select * FROM Favorites", ConPP)
                    Try
                        dtAdaptFav.SelectCommand.Transaction = DTrans
                        dtAdaptFav.Fill(Me, "Favorites")
                    Finally
                        If dtAdaptFav IsNot Nothing Then
                            DirectCast(dtAdaptFav, IDisposable).Dispose()
                        End If

                    End Try
                End If
            End If
            ' Each recursive call passes only DTrans, Recurse and InternalRecurse, so the optional
            ' flags fall back to their defaults: child levels load pictures and
            ' CategoriesOfPictures, but not thumbs or favorites.
            If Recurse Then
                If Not InternalRecurse Then
                    ILoop = New Collections.ObjectModel.Collection(Of Int64)
                End If
                ILoop.Add(ParentCategoryID)
                ' The recursion needs the row to reach the child links, so Nothing is refused; the
                ' exception is wrapped like any other error below.
                If ParentCategoryRow Is Nothing Then
                    Throw New ApplicationException("ParentCat is nothing on recurse!")
                End If
                ' The ParentCategories rows reached through the typed relations from
                ' ParentCategoryRow are the links that lead to each next level.
                For Each ParentCatRow As ParentCategoriesRow In ParentCategoryRow.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatParentCat_Cat
                    ' Skipping IDs already in ILoop keeps a cycle in the hierarchy from recursing
                    ' without end.
                    If Not ILoop.Contains(ParentCatRow.CategoryID) Then
                        FilldsPPT(ParentCatRow.CategoryID, ParentCatRow, DTrans, Recurse, True)
                    End If
                Next
            End If

        Catch ex As Exception
            ' In a recursion each level wraps the inner error again, so the original exception
            ' sits at the bottom of the InnerException chain.
            Throw New ApplicationException("clsDBPP.FilldsPPT Error!", ex)

        Finally
            If BoolDisposeConn Then ConPP.Close()
            _Initializing = False
        End Try
    End Sub
End Class
