Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling

Partial Public Class dsPP
    Inherits Global.System.Data.DataSet
    
    Friend Function SaveChanges(Optional ByVal AcceptIfNot As Boolean = False, Optional ByVal blnAsk As Boolean = True, Optional ByVal Caption As String = "", Optional ByVal Title As String = "") As MsgBoxResult
        'OK, complicated, yet easy-to-grasp process to save changes:
        If Me.HasChanges AndAlso Me.GetChanges.Tables.Count > 0 Then
            If gDebug Then
                For Each dTable As DataTable In Me.GetChanges.Tables
                    For Each drow As DataRow In dTable.Rows
                        For Each dCol As DataColumn In dTable.Columns
                            If drow.RowState = DataRowState.Deleted Then
                                If gDebug Then
                                End If
                            End If
                        Next dCol
                    Next drow
                Next dTable
            End If
            Dim Result As MsgBoxResult
            If Not blnAsk Then
                Result = MsgBoxResult.Yes
            Else
                Result = MsgBox(If(Caption <> "", Caption, GetLang("SaveChanges", "Änderungen in der Datenbank speichern?", "general")), MsgBoxStyle.YesNoCancel, Title)
            End If
            If Result = MsgBoxResult.Yes Then
                'commit changes to X -> save
                Try
                    Me.UpdateAll()
                Catch ex2 As DBConcurrencyException
                    Dim errorString As String = ""
                    If ex2.Row.RowState <> DataRowState.Deleted Then
                        For Each obj As Object In ex2.Row.ItemArray
                            errorString &= ControlChars.NewLine & obj.ToString
                        Next
                    Else
                        errorString &= ControlChars.NewLine & "Row deleted"
                    End If
                    MsgBox(GetLang("DBConcurrenceException", "DBConcurrencyException Row ", "general") & ex2.Row.ToString & " RowCount " & ex2.RowCount & " Row Error: " & ex2.Row.RowError.ToString & " Message: " & ex2.Message & " Content: " & errorString)
                    Result = MsgBoxResult.Cancel
                Catch ex As Exception
                    HandleError(ex, "cldDBRep.SaveChanges ")
                    Result = MsgBoxResult.Cancel
                End Try
            ElseIf AcceptIfNot Then
                'Testing only -> accept changes
                Me.AcceptChanges()
            End If
            Return Result
        End If
    End Function
    
    Public Function ExecuteCommand(ByVal qry As String, Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        Dim CloseConPP As Boolean
        Dim sqlCmd As SQLite.SQLiteCommand
        Try
            sqlCmd = New SQLite.SQLiteCommand(qry, ConPP)
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            sqlCmd.Transaction = dTrans
            Return sqlCmd.ExecuteNonQuery
        Catch ex As Exception
            Throw New ApplicationException("dsPP.ExecuteCommand Error!", ex)
        Finally
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            If CloseConPP Then ConPP.Close()
            sqlCmd = Nothing
        End Try
    End Function
    
    Public Function ExecuteScalarInt(ByVal qry As String, Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        Dim CloseConPP As Boolean
        Dim sqlCmd As SQLite.SQLiteCommand
        Try
            sqlCmd = New SQLite.SQLiteCommand(qry, ConPP)
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            sqlCmd.Transaction = dTrans
            Return CInt(sqlCmd.ExecuteScalar)
        Catch ex As Exception
            Throw New ApplicationException("dsPP.ExecuteScalarInt Error!", ex)
        Finally
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            If CloseConPP Then ConPP.Close()
            sqlCmd = Nothing
        End Try
    End Function
    
    Public Function GetDataTable(ByVal qry As String, Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing, Optional ByRef dt As DataTable = Nothing) As DataTable
        Dim CloseConPP As Boolean
        Try
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            gStatus = "GetDataTable QRY: " & qry
            Dim Rdt As DataTable
            If Not dt Is Nothing Then
                Rdt = dt
            Else
                Rdt = New DataTable
            End If
            Dim dap As New SQLite.SQLiteDataAdapter(qry, ConPP)
            If Not dTrans Is Nothing Then dap.SelectCommand.Transaction = dTrans
            dap.Fill(Rdt)
            Return Rdt
        Catch ex As Exception
            Throw New ApplicationException("dsPP.GetTable: " & ex.Message, ex)
        Finally
            If CloseConPP Then ConPP.Close()
        End Try
    End Function
    
    Public Function GetReader(ByVal qry As String, Optional ByVal CommandBehavior As CommandBehavior = CommandBehavior.CloseConnection, Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As SQLite.SQLiteDataReader
        Dim dcmd As SQLite.SQLiteCommand
        Dim dr As SQLite.SQLiteDataReader
        Dim CloseConPP As Boolean
        Try
            ' An open data reader will have an open connection until it is closed. Always close the reader!
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            gStatus = "GetReader QRY: " & qry
            dcmd = New SQLite.SQLiteCommand(qry, ConPP)
            dcmd.Transaction = dTrans
            dr = dcmd.ExecuteReader(CommandBehavior)
            Return dr
        Catch ex As Exception
            If CloseConPP Then ConPP.Close()
            Throw New ApplicationException("dsPP.GetReader: " & ex.Message, ex)
        Finally
            dcmd = Nothing
            dr = Nothing
        End Try
    End Function
    
    Friend Function getNextMaxCatID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        If _CatID >= 0 Then
            _CatID += 1
            Return _CatID
        End If
        Static sqlCmd As SQLite.SQLiteCommand
        Dim CloseConPP As Boolean
        Try
            If sqlCmd Is Nothing Then
                sqlCmd = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM Categories", ConPP)
            End If
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            sqlCmd.Transaction = dTrans
            Dim o As Object = sqlCmd.ExecuteScalar
            _CatID = If(IsDBNull(o), 0, CInt(o))
            _CatID += 1
            Return _CatID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If CloseConPP Then ConPP.Close()
            sqlCmd = Nothing
        End Try
    End Function
    
    Friend Function getNextPositionOfCat(ByVal CatID As Long, Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Long
        Static sqlCmd As SQLite.SQLiteCommand
        Dim CloseConPP As Boolean
        Try
            'We need to update
            If Me.HasChanges AndAlso Me.CategoriesOfPictures.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent).Length > 0 Then
                Dim WasDontUpdate As Boolean
                WasDontUpdate = blnDontUpdate
                blnDontUpdate = False
                Try
                    Me.UpdateAll()
                Finally
                    blnDontUpdate = WasDontUpdate
                End Try
            End If

            Dim sqlstring As String
            sqlstring = "Select MAX(Position) AS MaxID FROM CategoriesOfPictures WHERE CategoryID = " & CatID
            If sqlCmd Is Nothing Then
                sqlCmd = New SQLite.SQLiteCommand(sqlstring, ConPP)
            End If
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            sqlCmd.Transaction = dTrans
            Dim o As Object = sqlCmd.ExecuteScalar
            getNextPositionOfCat = If(IsDBNull(o), 0, CInt(o))
            getNextPositionOfCat += 1
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxPositionOfCat Error ", ex)
        Finally
            If CloseConPP Then ConPP.Close()
            sqlCmd = Nothing
        End Try
    End Function
    
    Friend Function getNextMaxCatOPicsID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        Static catOPicsLock As New Object
        SyncLock catOPicsLock
        If _CatOPicsID >= 0 Then
            _CatOPicsID += 1
            Return _CatOPicsID
        End If
        Static sqlCmd As SQLite.SQLiteCommand
        Dim CloseConPP As Boolean
        Try
            If sqlCmd Is Nothing Then
                sqlCmd = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM CategoriesOfPictures", ConPP)
            End If
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            sqlCmd.Transaction = dTrans
            Dim o As Object = sqlCmd.ExecuteScalar
            _CatOPicsID = If(IsDBNull(o), 0, CInt(o))
            _CatOPicsID += 1
            Return _CatOPicsID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If CloseConPP Then ConPP.Close()
            sqlCmd = Nothing
        End Try
        End SyncLock
    End Function
    
    Friend Function getNextMaxParentCatID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        If _ParentCatID >= 0 Then
            _ParentCatID += 1
            Return _ParentCatID
        End If
        Static sqlCmd As SQLite.SQLiteCommand
        Dim CloseConPP As Boolean
        Try
            If sqlCmd Is Nothing Then
                sqlCmd = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM ParentCategories", ConPP)
            End If
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            sqlCmd.Transaction = dTrans
            Dim o As Object = sqlCmd.ExecuteScalar
            _ParentCatID = If(IsDBNull(o), 0, CInt(o))
            _ParentCatID += 1
            Return _ParentCatID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If CloseConPP Then ConPP.Close()
            sqlCmd = Nothing
        End Try
    End Function
    
    Friend Function getNextMaxPictureID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        If _PicID >= 0 Then
            _PicID += 1
            Return _PicID
        End If
        Static sqlCmd As SQLite.SQLiteCommand
        Dim CloseConPP As Boolean
        Try
            If sqlCmd Is Nothing Then
                sqlCmd = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM Pictures", ConPP)
            End If
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            sqlCmd.Transaction = dTrans
            Dim o As Object = sqlCmd.ExecuteScalar
            _PicID = If(IsDBNull(o), 0, Math.Max(0, CInt(o)))
            _PicID += 1
            Return _PicID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If CloseConPP Then ConPP.Close()
            sqlCmd = Nothing
        End Try
    End Function
    
    Friend Function getNextMaxThumbID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        Static sqlCmd As SQLite.SQLiteCommand
        Static tSem As New System.Threading.Semaphore(1, gmaxThreadCount + 2)
        Try
            tSem.WaitOne()
            If _ThumbID >= 0 Then
                _ThumbID += 1
                Return _ThumbID
            End If
            Dim CloseConPP As Boolean
            Try
                If sqlCmd Is Nothing Then
                    sqlCmd = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM Thumbs", ConPP)
                End If
                If ConPP.State = ConnectionState.Closed Then
                    ConPP.Open()
                    CloseConPP = True
                End If
                sqlCmd.Transaction = dTrans
                Dim o As Object = sqlCmd.ExecuteScalar
                _ThumbID = If(IsDBNull(o), 0, CInt(o))
                _ThumbID += 1
                Return _ThumbID
            Catch ex As Exception
                Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
            Finally
                If CloseConPP Then ConPP.Close()
                sqlCmd = Nothing
            End Try
        Finally
            tSem.Release()
        End Try
    End Function
    
    Public Function getNextMaxFavFolderID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        If _FavFolderID >= 0 Then
            _FavFolderID += 1
            Return _FavFolderID
        End If
        Static sqlCmd As SQLite.SQLiteCommand
        Dim CloseConPP As Boolean
        Try
            If sqlCmd Is Nothing Then
                sqlCmd = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM FavFolder", ConPP)
            End If
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            sqlCmd.Transaction = dTrans
            Dim o As Object = sqlCmd.ExecuteScalar
            _FavFolderID = If(IsDBNull(o), 0, CInt(o))
            _FavFolderID += 1
            Return _FavFolderID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If CloseConPP Then ConPP.Close()
            sqlCmd = Nothing
        End Try
    End Function
    
    Public Function getNextMaxFavID(Optional ByRef dTrans As SQLite.SQLiteTransaction = Nothing) As Integer
        If _FavID >= 0 Then
            _FavID += 1
            Return _FavID
        End If
        Static sqlCmd As SQLite.SQLiteCommand
        Dim CloseConPP As Boolean
        Try
            If sqlCmd Is Nothing Then
                sqlCmd = New SQLite.SQLiteCommand("Select MAX(ID) AS MaxID FROM Favorites", ConPP)
            End If
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                CloseConPP = True
            End If
            sqlCmd.Transaction = dTrans
            Dim o As Object = sqlCmd.ExecuteScalar
            _FavID = If(IsDBNull(o), 0, CInt(o))
            _FavID += 1
            Return _FavID
        Catch ex As Exception
            Throw New ApplicationException("dsPP.getMaxCatID Error ", ex)
        Finally
            If CloseConPP Then ConPP.Close()
            sqlCmd = Nothing
        End Try
    End Function
    
    Public Function AddCategory(ByVal Name As String, ByVal IsSlideShow As Boolean, ByVal Folder As String, ByVal AddFilesOnCheck As Boolean, ByVal RemoveFilesOnCheck As Boolean, Optional ByVal CategoryRowParent As CategoriesRow = Nothing, Optional ByRef ParentCategoriesRow As ParentCategoriesRow = Nothing, Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing) As CategoriesRow
        Return PAddCategory(Name, IsSlideShow, Folder, AddFilesOnCheck, RemoveFilesOnCheck, CategoryRowParent, Nothing, ParentCategoriesRow, DTrans)
    End Function
    
    Public Function AddCategory(ByVal CategoryRow As CategoriesRow, ByVal CategoryRowParent As CategoriesRow, ByVal Folder As String, ByVal AddFilesOnCheck As Boolean, ByVal RemoveFilesOnCheck As Boolean, Optional ByRef dtrans As SQLite.SQLiteTransaction = Nothing) As ParentCategoriesRow
        Dim RetRow As ParentCategoriesRow = Nothing
        PAddCategory("", False, Folder, AddFilesOnCheck, RemoveFilesOnCheck, CategoryRowParent, CategoryRow, RetRow, dtrans)
        Return RetRow
    End Function
    
    Public Function AddCategory(ByVal ID As Integer, ByVal Name As String, Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing) As CategoriesRow
        Dim CloseCon As Boolean
        If ConPP.State = ConnectionState.Closed Then
            ConPP.Open()
            CloseCon = True
        End If
        Dim NewRow As CategoriesRow
        Dim NewRows(0) As CategoriesRow
        Dim doCommit As Boolean
        Try
            If DTrans Is Nothing Then
                DTrans = ConPP.BeginTransaction
                doCommit = True
            End If
            NewRow = Me.Categories.AddCategoriesRow(ID, Name)
            NewRows(0) = NewRow
            UpdateDTCat(DTrans, NewRows, True)
            If doCommit Then DTrans.Commit()
        Catch Ex As Exception
            If doCommit Then DTrans.Rollback()
            NewRow = Nothing
            HandleError(Ex, "dsPP.PAddCategory")
        Finally
            If doCommit Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
            If CloseCon Then ConPP.Close()
        End Try
        Return NewRow
    End Function
End Class
