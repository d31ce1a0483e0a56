Option Strict Off
Option Explicit On

Imports System.Data.SQLite
Imports LibBrabeTro

Partial Public Class dsPP
    Inherits System.Data.DataSet

    Public Function FilldsPPTSearch(ByVal Category As String, ByVal Name As String, ByVal Comment As String, ByVal description As String, Optional ByVal dtCreatedFrom As Date = Nothing, Optional ByVal dtCreatedTO As Date = Nothing, Optional ByVal dtModifiedFrom As Date = Nothing, Optional ByVal dtModifiedTo As Date = Nothing, Optional ByVal dtCompare As Date = Nothing, Optional ByVal blnDontFillThumbs As Boolean = False, Optional ByVal blnWholeWord As Boolean = False, Optional ByRef DTrans As SQLiteTransaction = Nothing) As PicturesDataTable
        Dim strFnc As String = "clsDBPP.FilldsPPTByPictureID"
        ClsGlobal.gStatus = strFnc & " Start"
        If dtCompare = Nothing Then dtCompare = Now
        Dim blnClose As Boolean
        Me._Initializing = True
        Dim strSQLZ As String
        Dim strWHEREPictures As String = ""
        Dim whereSearch As String
        Dim whereCreated As String
        Dim whereModified As String
        Dim whereDescription As String
        Dim whereName As String
        Dim whereComment As String
        Try
            With Me
                .Thumbs.Clear()
                .CategoriesOfPictures.Clear()
                .Favorites.Clear()
                .Pictures.Clear()
                .ParentCategories.Clear()
                .Categories.Clear()
            End With
            If String.IsNullOrEmpty(Category) = False Then
                If blnWholeWord Then
                    whereSearch = "ID in (Select PictureID FROM CategoriesOfPictures WHERE CategoryID IN (Select ID FROM Categories WHERE (Name REGEXP '\b" & clsTools.MakeFitForQuery(Category, True) & "\b'))) "
                Else
                    whereSearch = "ID in (Select PictureID FROM CategoriesOfPictures WHERE CategoryID IN (Select ID FROM Categories WHERE (Name LIKE " & clsTools.MakeFitForQueryWCP(Category) & "))) "
                End If
            Else
                whereSearch = ""
            End If
            If String.IsNullOrEmpty(Name) = False Then
                If blnWholeWord Then
                    whereName = "Name REGEXP '\b" & clsTools.MakeFitForQuery(Name, True) & "\b'"
                Else
                    whereName = "Name LIKE '%" & clsTools.MakeFitForQuery(Name, True) & "%'"
                End If
            Else
                whereName = ""
            End If
            If String.IsNullOrEmpty(description) = False Then
                If blnWholeWord Then
                    whereDescription = "Description REGEXP '\b" & clsTools.MakeFitForQuery(description, True) & "\b'"
                Else
                    whereDescription = "Description LIKE '%" & clsTools.MakeFitForQuery(description, True) & "%'"
                End If
            Else
                whereDescription = ""
            End If
            If String.IsNullOrEmpty(Comment) = False Then
                If blnWholeWord Then
                    whereComment = "Comment REGEXP '\b" & clsTools.MakeFitForQuery(Comment, True) & "\b'"
                Else
                    whereComment = "Comment LIKE '%" & clsTools.MakeFitForQuery(Comment, True) & "%'"
                End If
            Else
                whereComment = ""
            End If
            If dtCreatedFrom <> Nothing AndAlso dtCreatedTO <> Nothing Then
                If dtCreatedFrom <> dtCompare OrElse dtCreatedTO <> dtCompare Then
                    whereCreated = "DateCreated >= ? AND DateCreated <= ?"
                Else
                    whereCreated = ""
                End If
            Else
                whereCreated = ""
            End If
            If dtModifiedFrom <> Nothing AndAlso dtModifiedTo <> Nothing Then
                If dtModifiedFrom <> dtCompare OrElse dtModifiedTo <> dtCompare Then
                    whereModified = "DateLastChange >= ? AND DateLastChange <= ?"
                Else
                    whereModified = ""
                End If
            Else
                whereModified = ""
            End If

            Me.DataSetName = "dsPP"

            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                blnClose = True
            End If
            strSQLZ = "Select * FROM Pictures WHERE "
            Dim and1 As Boolean
            If String.IsNullOrEmpty(whereComment) = False Then
                strWHEREPictures &= whereComment
                and1 = True
            End If
            If String.IsNullOrEmpty(whereDescription) = False Then
                If and1 Then strWHEREPictures &= " AND "
                strWHEREPictures &= whereDescription
                and1 = True
            End If
            If String.IsNullOrEmpty(whereName) = False Then
                If and1 Then strWHEREPictures &= " AND "
                strWHEREPictures &= whereName
                and1 = True
            End If
            If String.IsNullOrEmpty(whereSearch) = False Then
                If and1 Then strWHEREPictures &= " AND "
                strWHEREPictures &= whereSearch
                and1 = True
            End If
            If String.IsNullOrEmpty(whereCreated) = False Then
                If and1 Then strWHEREPictures &= " AND "
                strWHEREPictures &= whereCreated
                and1 = True
            End If
            If String.IsNullOrEmpty(whereModified) = False Then
                If and1 Then strWHEREPictures &= " AND "
                strWHEREPictures &= whereModified
                and1 = True
            End If
            If Not and1 Then strWHEREPictures = "1=1"
            Using cmd As New SQLiteCommand(strSQLZ & strWHEREPictures, ConPP)
                cmd.Transaction = DTrans
                If String.IsNullOrEmpty(whereCreated) = False Then
                    cmd.Parameters.Add(New SQLiteParameter("dtCreatedFrom", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                    cmd.Parameters.Add(New SQLiteParameter("dtCreatedTo", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedTO))
                End If
                If String.IsNullOrEmpty(whereModified) = False Then
                    cmd.Parameters.Add(New SQLiteParameter("dtModifiedFrom", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                    cmd.Parameters.Add(New SQLiteParameter("dtModifiedTo", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                End If
                Using da As New SQLiteDataAdapter(cmd)
                    da.Fill(Me, "Pictures")
                End Using
            End Using
            strSQLZ = "Select * FROM Categories WHERE ID IN (Select CategoryID FROM CategoriesOfPictures WHERE PictureID IN (SELECT ID FROM Pictures WHERE " & strWHEREPictures & ")) OR ID IN (Select ParentCategoryID FROM ParentCategories  WHERE CategoryID IN (SELECT CategoryID FROM CategoriesOfPictures WHERE PictureID IN (SELECT ID FROM Pictures WHERE " & strWHEREPictures & ")))"
            Using cmd As New SQLiteCommand(strSQLZ, ConPP)
                cmd.Transaction = DTrans
                If String.IsNullOrEmpty(whereCreated) = False Then
                    cmd.Parameters.Add(New SQLiteParameter("dtCreatedFrom", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                    cmd.Parameters.Add(New SQLiteParameter("dtCreatedTo", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedTO))
                End If
                If String.IsNullOrEmpty(whereModified) = False Then
                    cmd.Parameters.Add(New SQLiteParameter("dtModifiedFrom", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                    cmd.Parameters.Add(New SQLiteParameter("dtModifiedTo", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                End If
                If String.IsNullOrEmpty(whereCreated) = False Then
                    cmd.Parameters.Add(New SQLiteParameter("dtCreatedFrom2", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                    cmd.Parameters.Add(New SQLiteParameter("dtCreatedTo2", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedTO))
                End If
                If String.IsNullOrEmpty(whereModified) = False Then
                    cmd.Parameters.Add(New SQLiteParameter("dtModifiedFrom2", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                    cmd.Parameters.Add(New SQLiteParameter("dtModifiedTo2", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                End If
                Using da As New SQLiteDataAdapter(cmd)
                    da.Fill(Me, "Categories")
                End Using
            End Using

            strSQLZ = "Select * FROM CategoriesOfPictures WHERE PictureID IN (SELECT ID FROM Pictures WHERE " & strWHEREPictures & ")"
            Using cmd As New SQLiteCommand(strSQLZ, ConPP)
                cmd.Transaction = DTrans
                If String.IsNullOrEmpty(whereCreated) = False Then
                    cmd.Parameters.Add(New SQLiteParameter("dtCreatedFrom", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                    cmd.Parameters.Add(New SQLiteParameter("dtCreatedTo", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedTO))
                End If
                If String.IsNullOrEmpty(whereModified) = False Then
                    cmd.Parameters.Add(New SQLiteParameter("dtModifiedFrom", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                    cmd.Parameters.Add(New SQLiteParameter("dtModifiedTo", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                End If
                Using da As New SQLiteDataAdapter(cmd)
                    Try
                        da.Fill(Me, "CategoriesOfPictures")
                    Catch ce As ConstraintException
                        Dim edr As dsPP.CategoriesOfPicturesRow
                        For Each edr In Me.CategoriesOfPictures
                            If edr.CategoriesRow Is Nothing OrElse edr.PicturesRow Is Nothing Then
                                edr.Delete()
                            End If
                        Next
                        Me.DeleteDoubleEntriesFromCatOPics(DTrans)
                        Me.UpdateDTCatOPics(DTrans, Nothing, True)
                        Me.EnforceConstraints = True
                    End Try
                End Using
            End Using

            strSQLZ = "Select * FROM ParentCategories  WHERE CategoryID IN (SELECT CategoryID FROM CategoriesOfPictures WHERE PictureID IN (SELECT ID FROM Pictures WHERE " & strWHEREPictures & "))"
            Using cmd As New SQLiteCommand(strSQLZ, ConPP)
                cmd.Transaction = DTrans
                If String.IsNullOrEmpty(whereCreated) = False Then
                    cmd.Parameters.Add(New SQLiteParameter("dtCreatedFrom", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                    cmd.Parameters.Add(New SQLiteParameter("dtCreatedTo", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedTO))
                End If
                If String.IsNullOrEmpty(whereModified) = False Then
                    cmd.Parameters.Add(New SQLiteParameter("dtModifiedFrom", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                    cmd.Parameters.Add(New SQLiteParameter("dtModifiedTo", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                End If
                Using da As New SQLiteDataAdapter(cmd)
                    Try
                        da.Fill(Me, "ParentCategories")
                    Catch ex As Exception
                        clsErrorHandling.HandleError(ex, "")
                    End Try
                End Using
            End Using


            If blnDontFillThumbs = False Then
                strSQLZ = "Select * FROM Thumbs where PictureID IN (SELECT ID FROM Pictures WHERE " & strWHEREPictures & ")"
                Using cmd As New SQLiteCommand(strSQLZ, ConPP)
                    cmd.Transaction = DTrans
                    If String.IsNullOrEmpty(whereCreated) = False Then
                        cmd.Parameters.Add(New SQLiteParameter("dtCreatedFrom", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                        cmd.Parameters.Add(New SQLiteParameter("dtCreatedTo", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateCreated", DataRowVersion.Current, dtCreatedTO))
                    End If
                    If String.IsNullOrEmpty(whereModified) = False Then
                        cmd.Parameters.Add(New SQLiteParameter("dtModifiedFrom", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                        cmd.Parameters.Add(New SQLiteParameter("dtModifiedTo", DbType.Date, 8, ParameterDirection.Input, False, 0, 0, "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                    End If
                    Using da As New SQLiteDataAdapter(cmd)
                        da.Fill(Me, "Thumbs")
                    End Using
                End Using
            End If
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "dsPP.FillDSPPTByPictureID")
        Finally
            If blnClose Then Me.ConPP.Close()
            Me._Initializing = False
        End Try
        Return Pictures
    End Function

    Public Sub FilldsPPT(Optional ByVal blnCreateAdaptersOnly As Boolean = False)
        Me._Initializing = True
        Dim blnClose As Boolean
        Try
            Me.DataSetName = "dsPP"
            If Not blnCreateAdaptersOnly Then
                If Me.ConPP.State = ConnectionState.Closed Then
                    Me.ConPP.Open()
                    blnClose = True
                End If
            End If
            If _daPics Is Nothing Then
                _daPics = New SQLiteDataAdapter("Select * FROM Pictures", ConPP)
            End If
            If blnCreateAdaptersOnly = False Then _daPics.Fill(Me, "Pictures")

            If _daCat Is Nothing Then
                _daCat = New SQLiteDataAdapter("Select * FROM Categories Where ID IN (Select CategoryID FROM ParentCategories)", ConPP)
            End If
            If blnCreateAdaptersOnly = False Then _daCat.Fill(Me, "Categories")

            If _daCatOPics Is Nothing Then
                _daCatOPics = New SQLiteDataAdapter("Select * FROM CategoriesOfPictures WHERE PictureID IN (Select ID FROM Pictures)  AND CategoryID IN (Select ID FROM Categories)", ConPP)
            End If
            If blnCreateAdaptersOnly = False Then _daCatOPics.Fill(Me, "CategoriesOfPictures")

            If _daParentCat Is Nothing Then
                _daParentCat = New SQLiteDataAdapter("Select * FROM ParentCategories WHERE CategoryID in (Select ID FROM Categories) AND ParentCategoryID IN (Select ID FROM Categories)", ConPP)
            End If
            If blnCreateAdaptersOnly = False Then _daParentCat.Fill(Me, "ParentCategories")

            If _daThumbs Is Nothing Then
                _daThumbs = New SQLiteDataAdapter("Select * FROM Thumbs WHERE PictureID IN (Select ID FROM Pictures)", ConPP)
            End If
            If blnCreateAdaptersOnly = False Then _daThumbs.Fill(Me, "Thumbs")

            If _daFavFolder Is Nothing Then
                _daFavFolder = New SQLiteDataAdapter("Select * FROM FavFolder", ConPP)
            End If
            If blnCreateAdaptersOnly = False Then _daFavFolder.Fill(Me, "FavFolder")
            If _daFav Is Nothing Then
                _daFav = New SQLiteDataAdapter("Select * FROM Favorites", ConPP)
            End If
            If blnCreateAdaptersOnly = False Then _daFav.Fill(Me, "Favorites")

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "dsPP.FillDSPPT")
        Finally
            If blnClose Then Me.ConPP.Close()
            Me._Initializing = False
        End Try
    End Sub

    Protected Function OpenDatabase(ByVal FileName As String, Optional ByRef DBPath As String = "") As SQLite.SQLiteConnection
        Dim constr As String = ""
        If ConPP IsNot Nothing Then
            ConPP.Close()
            ConPP = Nothing
        End If
        Dim Count As Integer
        Dim nConn As New SQLite.SQLiteConnection
        Do
            SaveChanges(True, True, "", "")
            Clear()
            Try
                If constr = "" Then
                    nConn.ConnectionString = "Data Source=" & FileName & ";Version=3;"
                    constr = nConn.ConnectionString
                Else : nConn.ConnectionString = constr
                End If
                ClsGlobal.gStatus = "dsPP.OpenDatabase Open Connection " & nConn.ConnectionString
                nConn.Open()

                nConn.BeginTransaction()

                ConPP = nConn
                DBPath = IO.Path.GetDirectoryName(FileName)
                _FileName = FileName

                ClsGlobal.gStatus = "Open Database succeed! Connection:" & nConn.ConnectionString

                FilldsPPT(True)

                Exit Do
            Catch ex As Exception
                If TypeOf ex Is SQLiteException Then
                    If CType(ex, SQLite.SQLiteException).ErrorCode = SQLiteErrorCode.[ReadOnly] Then
                        Throw ex
                    End If
                End If
                MsgBox(ClsGlobal.GetLang("ConnectFailed", "Could not open Connection ", "general") & nConn.ConnectionString & vbCrLf & "Error " & ex.ToString)
                My.Application.Log.WriteException(ex)
                Console.WriteLine(ex.ToString)
                If Count < 10 Then
                    FileName = IO.Path.Combine(My.Application.Info.DirectoryPath, "PPSqlite.sqlite")
                    If Count < 2 Then constr = "Data Source=" & FileName & ";Version=3;"
                    If Count >= 2 Then constr = InputBox(ClsGlobal.GetLang("EnterConString", "Enter Connection String", "general"), "Connect Try " & Count, constr)
                    Count += 1
                    If Count > 1 And constr <> "" Or Count <= 1 Then Continue Do
                    Throw New ApplicationException("Could not open Database! File: " & FileName & " Connectionstring: " & constr, ex)
                Else : Throw New ApplicationException("Could not open Database! File: " & FileName & " Connectionstring: " & constr, ex)
                End If
            Finally
                If nConn IsNot Nothing AndAlso nConn.State <> ConnectionState.Closed Then nConn.Close()
            End Try
        Loop
        Return nConn
    End Function

End Class
