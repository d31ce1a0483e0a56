Option Strict Off

Imports System.Threading
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling

Partial Public Class dsPP
    Inherits Global.System.Data.DataSet
    
    Friend Function SaveChanges(Optional ByVal AcceptIfNot As Boolean = False, Optional ByVal blnAsk As Boolean = True, Optional ByVal Caption As String = "", Optional ByVal Title As String = "") As MsgBoxResult
        Dim result As MsgBoxResult
        If Me.HasChanges AndAlso Me.GetChanges().Tables.Count > 0 Then
            If blnAsk = False Then
                result = MsgBoxResult.Yes
            Else
                result = MsgBox(If(Caption <> "", Caption, GetLang("SaveChanges", "Änderungen in der Datenbank speichern?", "general")), MsgBoxStyle.YesNoCancel, Title)
            End If
            If result = MsgBoxResult.Yes Then
                Try
                    UpdateAll()
                Catch ex As DBConcurrencyException
                    Dim strER As String = ""
                    If ex.Row.RowState <> DataRowState.Deleted Then
                        For Each items As Object In ex.Row.ItemArray
                            Dim test As Object = items
                            strER = strER & vbCrLf & test.ToString
                        Next
                    Else
                        strER = strER & vbCrLf & "Row deleted"
                    End If
                    MsgBox(GetLang("DBConcurrenceException", "DBConcurrencyException Row ", "general") & ex.Row.ToString & " RowCount " & ex.RowCount & " Row Error: " & ex.Row.RowError.ToString & " Message: " & ex.Message & " Content: " & strER)
                    result = MsgBoxResult.Cancel
                Catch ex As Exception
                    HandleError(ex, "cldDBRep.SaveChanges ")
                    result = MsgBoxResult.Cancel
                End Try
            ElseIf AcceptIfNot Then
                Me.AcceptChanges()
            End If
        End If
        Return result
    End Function
    
    Public Function ExecuteCommand(ByVal qry As String, Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer

        Dim bClose As Boolean
        Dim cmd As SQLite.SQLiteCommand
        Try
            cmd = New SQLite.SQLiteCommand(qry, ConPP)
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                bClose = True
            End If
            cmd.Transaction = dTrans
            Return cmd.ExecuteNonQuery
        Catch ex As Exception
            Throw New ApplicationException("dsPP.ExecuteCommand Error!", ex)
        Finally
            If bClose Then Me.ConPP.Close()
            cmd = Nothing
        End Try
    End Function
    Public Function ExecuteScalarInt(ByVal qry As String, Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer

        Dim bClose As Boolean
        Dim cmd As SQLite.SQLiteCommand
        Try
            cmd = New SQLite.SQLiteCommand(qry, ConPP)
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                bClose = True
            End If
            cmd.Transaction = dTrans
            Return CInt(cmd.ExecuteScalar)
        Catch ex As Exception
            Throw New ApplicationException("dsPP.ExecuteScalarInt Error!", ex)
        Finally
            If bClose Then Me.ConPP.Close()
            cmd = Nothing
        End Try
    End Function
    Public Function GetDataTable(ByVal qry As String, Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing, Optional ByRef dt As DataTable = Nothing) As DataTable
        Dim lclDT As DataTable
        Dim bClose As Boolean
        Try
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                bClose = True
            End If
            gStatus = "GetDataTable QRY: " & qry
            If Not dt Is Nothing Then
                lclDT = dt
            Else
                lclDT = New DataTable
            End If
            Dim adp As New SQLite.SQLiteDataAdapter(qry, ConPP)
            If Not dTrans Is Nothing Then adp.SelectCommand.Transaction = dTrans
            adp.Fill(lclDT)
        Catch ex As Exception
            Throw New ApplicationException("dsPP.GetTable: " & ex.Message, ex)
        Finally
            If bClose Then Me.ConPP.Close()
        End Try
        Return lclDT
    End Function
    Public Function GetReader(ByVal qry As String, Optional ByVal CommandBehavior As CommandBehavior = CommandBehavior.CloseConnection, Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As SQLite.SQLiteDataReader
        Dim bClose As Boolean
        Dim cmd As SQLite.SQLiteCommand
        Dim reader As SQLite.SQLiteDataReader
        Try
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                bClose = True
            End If
            gStatus = "GetReader QRY: " & qry
            cmd = New SQLite.SQLiteCommand(qry, ConPP)
            cmd.Transaction = dTrans
            reader = cmd.ExecuteReader(CommandBehavior)
            Return reader
        Catch ex As Exception
            If bClose Then Me.ConPP.Close()
            Throw New ApplicationException("dsPP.GetReader: " & ex.Message, ex)
        Finally
            cmd = Nothing
            reader = Nothing
        End Try
    End Function
   
    Friend Function getNextMaxCatID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        If Me._CatID >= 0 Then
            Me._CatID = Me._CatID + 1
            Return Me._CatID
        End If
        Dim bClose As Boolean
        Try
            If Me.alCategories Is Nothing Then
                Me.alCategories = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM Categories", ConPP)
            End If
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                bClose = True
            End If
            alCategories.Transaction = dTrans
            Dim retObj As Object = alCategories.ExecuteScalar
            Me._CatID = If(IsDBNull(retObj), 0, CInt(retObj))
            Me._CatID = Me._CatID + 1
            Return Me._CatID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If bClose Then Me.ConPP.Close()
            Me.alCategories = Nothing
        End Try
    End Function
    Friend Function getNextPositionOfCat(ByVal CatID As Long, Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Long
        Dim bClose As Boolean
        Try
            If Me.HasChanges AndAlso CategoriesOfPictures.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent).Length > 0 Then
                Dim blnDont As Boolean = blnDontUpdate
                blnDontUpdate = False
                UpdateAll()
                blnDontUpdate = blnDont
            End If
            Dim strQRY As String = "Select MAX(Position) AS MaxID FROM CategoriesOfPictures WHERE CategoryID = " & CatID
            If Me.alMaxPosCOP Is Nothing Then
                Me.alMaxPosCOP = New SQLite.SQLiteCommand(strQRY, ConPP)
            End If
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                bClose = True
            End If
            alMaxPosCOP.Transaction = dTrans
            Dim retObj As Object = alMaxPosCOP.ExecuteScalar
            Dim Getting_Position As Long
            Getting_Position = If(IsDBNull(retObj), 0, CInt(retObj))
            Getting_Position = Getting_Position + 1
            Return Getting_Position
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxPositionOfCat Error ", ex)
        Finally
            If bClose Then Me.ConPP.Close()
            Me.alMaxPosCOP = Nothing
        End Try
    End Function

    Friend Function getNextMaxCatOPicsID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        Static COPIDSync As New Object
        Dim bClose, Getting_COPID As Boolean
        SyncLock COPIDSync
        Do While Getting_COPID
            Thread.Sleep(10)
        Loop
        Getting_COPID = True
        If Me._CatOPicsID >= 0 Then
            Me._CatOPicsID = Me._CatOPicsID + 1
            getNextMaxCatOPicsID = Me._CatOPicsID
        Else
            Try
                If Me.alMaxCOPID Is Nothing Then
                    Me.alMaxCOPID = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM CategoriesOfPictures", ConPP)
                End If
                If Me.ConPP.State = ConnectionState.Closed Then
                    Me.ConPP.Open()
                    bClose = True
                End If
                alMaxCOPID.Transaction = dTrans
                Dim retObj As Object = alMaxCOPID.ExecuteScalar
                Me._CatOPicsID = If(IsDBNull(retObj), 0, CInt(retObj))
                Me._CatOPicsID = Me._CatOPicsID + 1
                Return Me._CatOPicsID
            Catch ex As Exception
                Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
            Finally
                If bClose Then Me.ConPP.Close()
                Me.alMaxCOPID = Nothing
            End Try
        End If
        Getting_COPID = False
        End SyncLock
    End Function
    Friend Function getNextMaxParentCatID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        If Me._ParentCatID >= 0 Then
            Me._ParentCatID = Me._ParentCatID + 1
            Return Me._ParentCatID
        End If
        Dim bClose As Boolean
        Try
            If Me.alParentCategories Is Nothing Then
                Me.alParentCategories = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM ParentCategories", ConPP)
            End If
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                bClose = True
            End If
            alParentCategories.Transaction = dTrans
            Dim retObj As Object = alParentCategories.ExecuteScalar
            Me._ParentCatID = If(IsDBNull(retObj), 0, CInt(retObj))
            Me._ParentCatID = Me._ParentCatID + 1
            Return Me._ParentCatID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If bClose Then Me.ConPP.Close()
            Me.alParentCategories = Nothing
        End Try
    End Function
    
    Friend Function getNextMaxPictureID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        If Me._PicID >= 0 Then
            Me._PicID = Me._PicID + 1
            Return Me._PicID
        End If
        Dim bClose As Boolean
        Try
            If Me.alPictures Is Nothing Then
                Me.alPictures = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM Pictures", ConPP)
            End If
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                bClose = True
            End If
            alPictures.Transaction = dTrans
            Dim retObj As Object = alPictures.ExecuteScalar
            Me._PicID = If(IsDBNull(retObj), 0, CInt(retObj))
            Me._PicID = Me._PicID + 1
            Return Me._PicID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If bClose Then Me.ConPP.Close()
            Me.alPictures = Nothing
        End Try
    End Function
    Friend Function getNextMaxThumbID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        Static aoPicThumbsSyncObject As New Semaphore(1, gmaxThreadCount + 2)
        Try
            aoPicThumbsSyncObject.WaitOne()
            If Me._ThumbID >= 0 Then
                Me._ThumbID = Me._ThumbID + 1
                Return Me._ThumbID
            End If
            Dim bClose As Boolean
            Try
                If Me.alThumbs Is Nothing Then
                    Me.alThumbs = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM Thumbs", ConPP)
                End If
                If Me.ConPP.State = ConnectionState.Closed Then
                    Me.ConPP.Open()
                    bClose = True
                End If
                alThumbs.Transaction = dTrans
                Dim retObj As Object = alThumbs.ExecuteScalar
                Me._ThumbID = If(IsDBNull(retObj), 0, CInt(retObj))
                Me._ThumbID = Me._ThumbID + 1
                Return Me._ThumbID
            Catch ex As Exception
                Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
            Finally
                If bClose Then Me.ConPP.Close()
                Me.alThumbs = Nothing
            End Try
        Finally
            aoPicThumbsSyncObject.Release()
        End Try
    End Function
    Public Function getNextMaxFavFolderID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        If Me._FavFolderID >= 0 Then
            Me._FavFolderID = Me._FavFolderID + 1
            Return Me._FavFolderID
        End If
        Dim bClose As Boolean
        Try
            If Me.alFavoritesFolder Is Nothing Then
                Me.alFavoritesFolder = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM FavFolder", ConPP)
            End If
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                bClose = True
            End If
            alFavoritesFolder.Transaction = dTrans
            Dim retObj As Object = alFavoritesFolder.ExecuteScalar
            Me._FavFolderID = If(IsDBNull(retObj), 0, CInt(retObj))
            Me._FavFolderID = Me._FavFolderID + 1
            Return Me._FavFolderID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If bClose Then Me.ConPP.Close()
            Me.alFavoritesFolder = Nothing
        End Try
    End Function
    Public Function getNextMaxFavID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        If Me._FavID >= 0 Then
            Me._FavID = Me._FavID + 1
            Return Me._FavID
        End If
        Dim bClose As Boolean
        Try
            If Me.alFavorites Is Nothing Then
                Me.alFavorites = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM Favorites", ConPP)
            End If
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                bClose = True
            End If
            alFavorites.Transaction = dTrans
            Dim retObj As Object = alFavorites.ExecuteScalar
            Me._FavID = If(IsDBNull(retObj), 0, CInt(retObj))
            Me._FavID = Me._FavID + 1
            Return Me._FavID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If bClose Then Me.ConPP.Close()
            Me.alFavorites = Nothing
        End Try
    End Function
#Region "Public Functions"
    Public Function AddCategory(ByVal Name As String, ByVal IsSlideShow As Boolean, ByVal Folder As String, ByVal AddFilesOnCheck As Boolean, ByVal RemoveFilesOnCheck As Boolean, Optional ByVal CategoryRowParent As CategoriesRow = Nothing, Optional ByRef ParentCategoriesRow As ParentCategoriesRow = Nothing, Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing) As CategoriesRow
        Return PAddCategory(Name, IsSlideShow, Folder, AddFilesOnCheck, RemoveFilesOnCheck, CategoryRowParent, Nothing, ParentCategoriesRow, DTrans)
    End Function
    Public Function AddCategory(ByVal CategoryRow As CategoriesRow, ByVal CategoryRowParent As CategoriesRow, ByVal Folder As String, ByVal AddFilesOnCheck As Boolean, ByVal RemoveFilesOnCheck As Boolean, Optional ByRef dtrans As SQLite.SQLiteTransaction = Nothing) As ParentCategoriesRow
        Dim ParentCategoriesRow As ParentCategoriesRow = Nothing
        PAddCategory("", False, Folder, AddFilesOnCheck, RemoveFilesOnCheck, CategoryRowParent, CategoryRow, ParentCategoriesRow, dtrans)
        Return ParentCategoriesRow
    End Function
    Public Function AddCategory(ByVal ID As Integer, ByVal Name As String, Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing) As CategoriesRow
        Dim blnTrans, bClose As Boolean
        If Me.ConPP.State = ConnectionState.Closed Then
            Me.ConPP.Open()
            bClose = True
        End If
        Dim retCategoriesRow As CategoriesRow
        Dim CR(0) As CategoriesRow

        Try
            If DTrans Is Nothing Then
                DTrans = ConPP.BeginTransaction
                blnTrans = True
            End If
            retCategoriesRow = Me.Categories.AddCategoriesRow(ID, Name)
            CR(0) = retCategoriesRow
            Me.UpdateDTCat(DTrans, CR, True)
            If blnTrans Then
                DTrans.Commit()
            End If
        Catch ex As Exception
            If blnTrans Then DTrans.Rollback()
            retCategoriesRow = Nothing
            HandleError(ex, "dsPP.PAddCategory")
        Finally
            If blnTrans Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
            If bClose Then Me.ConPP.Close()
        End Try
        Return retCategoriesRow
    End Function

    Public Sub SetPosition(ByVal CatOPicsRow As CategoriesOfPicturesRow, ByVal Position As Long, Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing)
        Dim bHadTransaction As Boolean
        gStatus = "clsDBPP.SetPosition Start"
        Dim bClose As Boolean
        Dim ntime As Long = Now.Ticks
        If Me.ConPP.State = ConnectionState.Closed Then
            Me.ConPP.Open()
            bClose = True
        End If
        gStatus = "Connection Opened: " & (Now.Ticks - ntime)
        Try
            If DTrans Is Nothing Then
                DTrans = ConPP.BeginTransaction
                bHadTransaction = True
            End If
            gStatus = "TransactionCreated: " & (Now.Ticks - ntime)
            ' setDB position
            Dim rrrr() As DataRow = Nothing

            Dim vh, vh2 As CategoriesOfPicturesRow()
            If Not CatOPicsRow.IsPositionNull AndAlso CatOPicsRow.Position > 0 Then
                gStatus = "clsDBPP.SetPosition Look for existing Position"
                rrrr = Me.CategoriesOfPictures.Select("CategoryID = " & CatOPicsRow.CategoryID & " AND Position = " & Position)
                gStatus = "clsDBPP.SetPosition Fill up oldPosition"
                vh = Me.CategoriesOfPictures.Select("CategoryID = " & CatOPicsRow.CategoryID & " AND Position > " & CatOPicsRow.Position, "Position ASC")
                For Each row As CategoriesOfPicturesRow In vh
                    row.Position = row.Position - 1
                Next

                gStatus = "row.Position-1: " & (Now.Ticks - ntime)
            End If
            If rrrr Is Nothing OrElse rrrr.GetUpperBound(0) <> -1 Then
                If Position > 0 Then
                    gStatus = "clsDBPP.SetPosition Make Free new Position"
                    vh2 = Me.CategoriesOfPictures.Select("CategoryID = " & CatOPicsRow.CategoryID & " AND Position >= " & Position, "Position ASC")
                    For Each row As CategoriesOfPicturesRow In vh2
                        row.Position = row.Position + 1
                    Next
                    gStatus = "row.Position+1: " & (Now.Ticks - ntime)
                End If
            End If
            gStatus = "clsDBPP.SetPosition SetNew Position: " & Position
            CatOPicsRow.Position = Position
            gStatus = "New Position: " & (Now.Ticks - ntime)
            gStatus = "clsDBPP.SetPosition Update Position"
            Me.UpdateDTCatOPics(DTrans)
            gStatus = "Update DTCatOPics: " & (Now.Ticks - ntime)
            If bHadTransaction Then
                gStatus = "clsDBPP.SetPosition Commit Trans"

                DTrans.Commit()
                gStatus = "Commit: " & (Now.Ticks - ntime)
            End If
        Catch ex As Exception
            If bHadTransaction Then DTrans.Rollback()
            HandleError(ex)
        Finally
            If bHadTransaction Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
            If bClose Then Me.ConPP.Close()
        End Try
        gStatus = "Finished: " & (Now.Ticks - ntime)
    End Sub

#End Region
End Class
