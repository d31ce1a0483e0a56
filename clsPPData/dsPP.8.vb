' Adds to the typed dsPP data set a strongly typed Pictures table, routines that strip duplicate
' rows from the category-link, parent-category and thumbnail data, save routines for favorites and
' favorite folders, and a recursive walk over parent-category links. The duplicate routines either
' query the database through GetDataTable and ExecuteScalarInt and delete by ID with
' ExecuteCommand, or mark in-memory rows so that a later adapter update writes the change. The
' save routines build each adapter's insert, update and delete commands on first use. On every
' call they either join the caller's connection and transaction or open, commit and clean up their
' own. The parent-category walk keeps its visited rows in the class field ParentCategoriesRows,
' which is reset on each outer call.
Partial Public Class dsPP
    Inherits System.Data.DataSet
    
    <System.Serializable(),  _
     System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Partial Public Class PicturesDataTable
        Inherits DataTable
        Implements System.Collections.IEnumerable
        
        ''' <summary>
        ''' Names the table "Pictures" and runs InitClass between BeginInit and EndInit, so the
        ''' setup is applied as one initialization step.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "Pictures"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal table As DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            ' Locales are compared by their culture names, so "de-DE" against "en-US" counts as a
            ' difference and the table's own locale is copied.
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        ''' <summary>
        ''' Restores the table from serialized data. InitVars runs after the base constructor, so it
        ''' works on the restored table.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        ''' <summary>
        ''' Each column property returns a field held by the class, and none of them creates a
        ''' column.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property IDColumn() As DataColumn
            Get
                Return Me.columnID
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property FileColumn() As DataColumn
            Get
                Return Me.columnFile
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property CommentColumn() As DataColumn
            Get
                Return Me.columnComment
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property DescriptionColumn() As DataColumn
            Get
                Return Me.columnDescription
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property NameColumn() As DataColumn
            Get
                Return Me.columnName
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property DateLastChangeColumn() As DataColumn
            Get
                Return Me.columnDateLastChange
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property DateCreatedColumn() As DataColumn
            Get
                Return Me.columnDateCreated
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property WidthColumn() As DataColumn
            Get
                Return Me.columnWidth
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property HeightColumn() As DataColumn
            Get
                Return Me.columnHeight
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property SizeColumn() As DataColumn
            Get
                Return Me.columnSize
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property FlagsColumn() As DataColumn
            Get
                Return Me.columnFlags
            End Get
        End Property
        
        ''' <summary>
        ''' Mirrors Rows.Count and is hidden from property grids by Browsable(false).
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        ''' <summary>
        ''' Casts the row at index to PicturesRow. An index out of range throws just as Rows(index)
        ''' does.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Default Public ReadOnly Property Item(ByVal index As Integer) As PicturesRow
            Get
                Return CType(Me.Rows(index),PicturesRow)
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overloads Sub AddPicturesRow(ByVal row As PicturesRow)
            Me.Rows.Add(row)
        End Sub
        
        ''' <summary>
        ''' The values go into ItemArray in column order (ID, File, Comment, Description, Name,
        ''' DateLastChange, DateCreated, Width, Height, Size, Flags), so any change to the table's
        ''' column order must be matched here.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overloads Function AddPicturesRow(ByVal ID As Long, ByVal File As String, ByVal Comment As String, ByVal Description As String, ByVal Name As String, ByVal DateLastChange As Date, ByVal DateCreated As Date, ByVal Width As Long, ByVal Height As Long, ByVal Size As Long, ByVal Flags As Long) As PicturesRow
            Dim rowPicturesRow As PicturesRow
            rowPicturesRow = CType(Me.NewRow,PicturesRow)
            Dim columnValuesArray() As Object = New Object() {ID, File, Comment, Description, Name, DateLastChange, DateCreated, Width, Height, Size, Flags}
            rowPicturesRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowPicturesRow)
            Return rowPicturesRow
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function FindByID(ByVal ID As Long) As PicturesRow
            ' Rows.Find searches the table's primary key with a one-element key array holding ID.
            ' It returns Nothing when no row has that ID.
            Return CType(Me.Rows.Find(New Object() {ID}),PicturesRow)
        End Function
        
    End Class
    
    
#Region "RemoveDoubleEntries"
    ''' <summary>
    ''' Works directly in the database: a parent-category link is deleted when either its CategoryID
    ''' or its ParentCategoryID has no matching ID in Categories.
    ''' </summary>
    Public Sub RemoveNonExistentEntrysFROMParentCategories()
        Dim sqlCmd As String
        sqlCmd = "DELETE FROM ParentCategories WHERE CategoryID Not IN (Select ID FROM Categories)" & _
                                                  " OR ParentCategoryID Not IN (Select ID FROM Categories)"
        ExecuteCommand(sqlCmd)
    End Sub
    ''' <summary>
    ''' Checks each live row, taken from the caller's Rows array or else from the whole
    ''' CategoriesOfPictures table, against the stored data for another row with the same PictureID
    ''' and CategoryID. An added duplicate is removed, a modified one is reverted, and an unchanged
    ''' one is handled as the comment below describes. Example: an added row with ID 7, PictureID 3
    ''' and CategoryID 5, where stored row 4 has the same pair, gives a count of 1 and is removed.
    ''' </summary>
    Public Sub RemoveDoubleEntriesFromCatOPics(Optional ByRef Rows() As CategoriesOfPicturesRow = Nothing, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing)
        Dim aryVarCat() As System.Data.DataRow
        ReDim aryVarCat(-1)
        ' Constraint checking is turned off for the whole data set and is still off when the
        ' method returns.
        EnforceConstraints = False
        Dim lngIDX As Integer
        ' The bound is evaluated again on every pass, so removing rows from the table shortens the
        ' loop as it runs.
        Do Until lngIDX >= If(Rows Is Nothing, CategoriesOfPictures.Rows.Count, Rows.Length)
            Dim R As CategoriesOfPicturesRow
            Dim sqlCmd As String
            If Rows Is Nothing Then
                R = CategoriesOfPictures.Item(lngIDX)
            Else
                R = Rows(lngIDX)
            End If
            If Not (R.RowState = DataRowState.Deleted OrElse R.RowState = DataRowState.Detached) Then
                ' The SQL is built by concatenating the row's numeric IDs. The query runs in
                ' DTrans when one is given, so rows written earlier in that transaction are seen.
                sqlCmd = "Select count(*) FROM CategoriesOfPictures WHERE PictureID = " & CStr(R.PictureID) & " AND CategoryID = " & CStr(R.CategoryID) & " AND ID <> " & CStr(R.ID)
                Dim lngAnzahlZeilen As Integer = ExecuteScalarInt(sqlCmd, DTrans)
                If lngAnzahlZeilen > 0 Then
                    If R.RowState = DataRowState.Added Then
                        If Rows Is Nothing Then
                            ' RemoveAt shifts the later rows down by one. The index is therefore
                            ' stepped back, so that the increment at the end of the loop revisits
                            ' the same position.
                            CategoriesOfPictures.Rows.RemoveAt(lngIDX)
                            lngIDX = lngIDX - 1
                        Else
                            ' With a caller array, the row is removed from the table and its slot
                            ' is set to Nothing. Rows is ByRef, so the caller's array shows the
                            ' cleared slot.
                            CategoriesOfPictures.Rows.Remove(R)
                            Rows(lngIDX) = Nothing
                        End If
                    ElseIf R.RowState = DataRowState.Modified Then
                        ' Reverting the row drops the edit that made it a duplicate and restores
                        ' its original values.
                        R.RejectChanges()
                    Else
                        ' An unchanged row is only marked deleted, and only when a stored twin has a
                        ' lower ID, so of two stored twins the first is kept. The delete reaches the
                        ' database on the next adapter update.
                        If ExecuteScalarInt(sqlCmd & " AND ID < " & CStr(R.ID), DTrans) > 0 Then R.Delete()
                    End If
                End If
            End If
            lngIDX = lngIDX + 1
        Loop
    End Sub
    ''' <summary>
    ''' Works only in memory. For each live row, the table's Select filter finds the other rows with
    ''' the same PictureID and CategoryID, and those rows are marked deleted while the current one
    ''' is kept. Example: rows ID 1 and ID 9 share a pair, so at ID 1 row 9 is deleted, and row 9 is
    ''' skipped later because it is no longer live.
    ''' </summary>
    Public Sub DeleteDoubleEntriesFromCatOPics(Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing)
        Dim aryVarCat() As System.Data.DataRow
        ReDim aryVarCat(-1)
        EnforceConstraints = False
        Dim lngIDX As Integer
        ' The index runs from 0 to Count minus 2. The last row is never the current row, but it
        ' can still be deleted as another row's duplicate.
        Do Until lngIDX >= CategoriesOfPictures.Rows.Count - 1
            Dim R As CategoriesOfPicturesRow
            Dim sqlCmd As String
            R = CategoriesOfPictures.Item(lngIDX)
            If Not (R.RowState = DataRowState.Deleted OrElse R.RowState = DataRowState.Detached) Then
                sqlCmd = "PictureID = " & CStr(R.PictureID) & " AND CategoryID = " & CStr(R.CategoryID) & " AND ID <> " & CStr(R.ID)
                Dim aryDupEntriesROW As CategoriesOfPicturesRow() = CType(CategoriesOfPictures.Select(sqlCmd), CategoriesOfPicturesRow())
                For Each DupEntryRow As CategoriesOfPicturesRow In aryDupEntriesROW
                    DupEntryRow.Delete()
                Next
            End If
            lngIDX = lngIDX + 1
        Loop
    End Sub
    
    ''' <summary>
    ''' Predicate for Array.Find. It compares PictureID and CategoryID with _SearchedCatOPicsRow,
    ''' which must be set before the search starts.
    ''' </summary>
    Private Function FindCatOPics(ByVal CatOPicsRow As System.Data.DataRow) As Boolean
        If CType(CatOPicsRow("PictureID"), Integer) = CType(_SearchedCatOPicsRow("PictureID"), Integer) And CType(CatOPicsRow("CategoryID"), Integer) = CType(_SearchedCatOPicsRow("CategoryID"), Integer) Then
            Return True
        End If
        
        Return False
    End Function
    
    ''' <summary>
    ''' Predicate for Array.Find in RemoveDoubleEntriesFromParentCategories. It matches when
    ''' CategoryID and ParentCategoryID both equal those of _SearchedPCatRow.
    ''' </summary>
    Private Function FindPCat(ByVal PCatRow As System.Data.DataRow) As Boolean
        If CType(PCatRow("CategoryID"), Integer) = CType(_SearchedPCatRow("CategoryID"), Integer) And CType(PCatRow("ParentCategoryID"), Integer) = CType(_SearchedPCatRow("ParentCategoryID"), Integer) Then
            Return True
        End If
        
        Return False
    End Function
    
    ''' <summary>
    ''' The query returns each link whose CategoryID appears in some other link and whose
    ''' ParentCategoryID appears in some other link. The first row seen for each pair is remembered,
    ''' and later rows with the same pair are deleted by ID. Example: rows ID 1 and ID 2 both hold
    ''' (5, 2), so row 1 is kept and row 2 is deleted.
    ''' </summary>
    Public Sub RemoveDoubleEntriesFromParentCategories()
        Dim aryVarPCats() As System.Data.DataRow
        ReDim aryVarPCats(-1)
        
        Dim dtDoublePCats As DataTable
        Dim sqlCmd As String
        sqlCmd = "Select * FROM ParentCategories AS P0 WHERE CategoryID IN(Select CategoryID FROM ParentCategories AS P1 WHERE P1.ID <> P0.ID) " & _
                                 " AND ParentCategoryID IN (Select ParentCategoryID FROM ParentCategories AS P2 WHERE P2.ID <> P0.ID)"
        dtDoublePCats = GetDataTable(sqlCmd)
        
        For Each PCatRow As DataRow In dtDoublePCats.Rows
            ' FindPCat reads this field, so it has to be set before Array.Find runs.
            _SearchedPCatRow = PCatRow
            ' On the still-empty array Array.Find returns Nothing, so the first row of each pair
            ' always lands in the remembered list.
            If Array.Find(aryVarPCats, AddressOf FindPCat) IsNot Nothing Then
                sqlCmd = "Delete FROM ParentCategories WHERE ID = " & CType(PCatRow("ID"), String)
                ExecuteCommand(sqlCmd)
            Else
                ' The array starts with zero elements, from ReDim(-1), and grows by one slot for
                ' each new pair.
                ReDim Preserve aryVarPCats(aryVarPCats.GetUpperBound(0) + 1)
                aryVarPCats(aryVarPCats.GetUpperBound(0)) = PCatRow
            End If
        Next
    End Sub
#End Region
    
    ''' <summary>
    ''' Keeps the first thumbnail met for each PictureID and Size pair and deletes every later
    ''' thumbnail with the same pair by its ID. The query returns only thumbnails that share both
    ''' values with another thumbnail.
    ''' </summary>
    Public Sub RemoveDoubleEntriesFromThumbs()
        Dim dtDoubleEntriesInThumbs As System.Data.DataTable
        ' Holds 2 rows by 0 columns: row 0 stores PictureID and row 1 stores Size, one column per
        ' pair. ReDim Preserve can only grow the last dimension, so the pairs run along it.
        Dim aryThumbs(1, -1) As Integer
        Dim sqlCmd As String
        sqlCmd = "Select * FROM THUMBS AS T0 Where PictureID IN (Select PictureID FROM Thumbs as T1 Where T1.ID <> T0.ID AND T1.Size = T0.Size)"
        dtDoubleEntriesInThumbs = GetDataTable(sqlCmd)
        For Each DRow As System.Data.DataRow In dtDoubleEntriesInThumbs.Rows
            Dim blnFound As Boolean = False
            ' Scans every remembered pair without stopping early. blnFound ends up True if any
            ' column matches both values.
            For lngIDX As Integer = 0 To aryThumbs.GetUpperBound(1)
                If aryThumbs(0, lngIDX) = CType(DRow("PictureID"), Integer) AndAlso aryThumbs(1, lngIDX) = CType(DRow("Size"), Integer) Then blnFound = True
            Next
            If blnFound Then
                sqlCmd = "Delete FROM Thumbs WHERE ID = " & CType(DRow("ID"), String)
                ExecuteCommand(sqlCmd)
            Else
                ReDim Preserve aryThumbs(1, aryThumbs.GetUpperBound(1) + 1)
                aryThumbs(0, aryThumbs.GetUpperBound(1)) = CType(DRow("PictureID"), Integer)
                aryThumbs(1, aryThumbs.GetUpperBound(1)) = CType(DRow("Size"), Integer)
            End If
        Next
        ExecuteCommand(sqlCmd)
    End Sub
    
#Region "UpdateDataTable"
    ''' <summary>
    ''' Does nothing and returns False while _blnDontUpdate is set. Otherwise it writes Favorites
    ''' changes, for the whole table or only the given Rows, through _daFav, and returns True. A
    ''' transaction it starts is committed here. A transaction passed in by the caller is left for
    ''' the caller to commit or roll back.
    ''' </summary>
    Public Function UpdateDTFavorites(Optional ByRef dTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByRef Rows() As FavoritesRow = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        If _blnDontUpdate Then Exit Function
        
        ' Records in a global status string which step is running.
        LibBrabeTro.ClsGlobal.gStatus = "dsPP.UpdateDTFavorites Start"
        Dim Param As System.Data.SQLite.SQLiteParameter
        Dim blnCloseCon As Boolean
        Dim blnCommit As Boolean
        Try
            If _daFav.InsertCommand Is Nothing Then
                ' The placeholders are positional, so the parameters must be added in the same
                ' order as the columns in the SQL text.
                _daFav.InsertCommand = New System.Data.SQLite.SQLiteCommand("INSERT INTO Favorites(FolderID, ID, File, PictureID, NodePath) VALUES (?, ?, ?, ?, ?)", ConPP)
                Param = _daFav.InsertCommand.Parameters.Add("@FolderID", DbType.Int32, 4, "FolderID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFav.InsertCommand.Parameters.Add("@ID", DbType.Int64, 8, "ID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFav.InsertCommand.Parameters.Add("@File", DbType.String, 0, "File")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFav.InsertCommand.Parameters.Add("@PictureID", DbType.Int64, 8, "PictureID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFav.InsertCommand.Parameters.Add("@NodePath", DbType.StringFixedLength, 255, "NodePath")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
            End If
            If _daFav.UpdateCommand Is Nothing Then
                ' ID comes last because the WHERE clause follows the SET list. It is read from the
                ' Original version, so a row whose key was edited still updates its stored record.
                _daFav.UpdateCommand = New System.Data.SQLite.SQLiteCommand("Update Favorites Set FolderID = ?, File = ?, PictureID = ?, NodePath = ? WHERE ID = ?", ConPP)
                Param = _daFav.UpdateCommand.Parameters.Add("@FolderID", DbType.Int32, 4, "FolderID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFav.UpdateCommand.Parameters.Add("@File", DbType.String, 0, "File")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFav.UpdateCommand.Parameters.Add("@PictureID", DbType.Int64, 8, "PictureID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFav.UpdateCommand.Parameters.Add("@NodePath", DbType.StringFixedLength, 255, "NodePath")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFav.UpdateCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Original
                End With
            End If
            If _daFav.DeleteCommand Is Nothing Then
                ' Deleted rows have no Current version, so the delete command takes ID from the
                ' Original version.
                _daFav.DeleteCommand = New System.Data.SQLite.SQLiteCommand("Delete FROM Favorites WHERE ID = ?", ConPP)
                Param = _daFav.DeleteCommand.Parameters.Add("@ID", DbType.Int64, 8, "ID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Original
                End With
            End If
            
            ' The connection is closed in Finally only if it was opened here, so a connection the
            ' caller left open stays open.
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnCloseCon = True
            End If
            ' With no transaction passed in, one is started here, and blnCommit marks it as owned
            ' by this call, which makes it responsible for commit, rollback and disposal.
            If dTrans Is Nothing Then
                dTrans = ConPP.BeginTransaction
                blnCommit = True
            End If
            ' The transaction object can change from call to call, so all three commands are bound
            ' to it again each time.
            _daFav.InsertCommand.Transaction = dTrans
            _daFav.DeleteCommand.Transaction = dTrans
            _daFav.UpdateCommand.Transaction = dTrans
            If Rows Is Nothing Then
                _daFav.Update(DirectCast(Favorites, DataTable))
            Else
                _daFav.Update(Rows)
            End If
            ' The commit comes before AcceptChanges, so the rows are marked clean only once the
            ' write is durable. With AcceptChanges set to False, the caller decides the row
            ' states.
            If blnCommit Then
                dTrans.Commit()
            End If
            If AcceptChanges Then
                If Rows Is Nothing Then
                    Favorites.AcceptChanges()
                Else
                    For Each R As FavoritesRow In Rows
                        ' Deleted and detached rows are left as they are. Only live rows in the
                        ' caller's array are accepted.
                        If R.RowState <> DataRowState.Deleted AndAlso R.RowState <> DataRowState.Detached Then R.AcceptChanges()
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            ' On failure the row edits are discarded when AcceptChanges is True, but only a
            ' transaction started here is rolled back. The error is then rethrown with the
            ' original as its inner exception.
            If AcceptChanges Then
                If Rows Is Nothing Then
                    Favorites.RejectChanges()
                Else
                    For Each R As FavoritesRow In Rows
                        If R.RowState <> DataRowState.Deleted AndAlso R.RowState <> DataRowState.Detached Then R.RejectChanges()
                    Next
                End If
            End If
            If blnCommit Then
                dTrans.Rollback()
            End If
            Throw New System.ApplicationException("dsPP.UpdateDTFavorites Error!", ex)
        Finally
            Param = Nothing
            ' A transaction owned by this call is disposed, and the ByRef argument is reset to
            ' Nothing, so the caller's variable holds no disposed object.
            If blnCloseCon Then
                ConPP.Close()
            End If
            If blnCommit Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try
    End Function
    
    ''' <summary>
    ''' Same flow as UpdateDTFavorites, for the FavFolder table and _daFavFolder, with ID, Name and
    ''' ParentID as the columns. The same ownership rules apply to the connection and the
    ''' transaction.
    ''' </summary>
    Public Function UpdateDTFavFolder(Optional ByRef dTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByRef Rows() As FavFolderRow = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        If _blnDontUpdate Then Exit Function
        
        LibBrabeTro.ClsGlobal.gStatus = "dsPP.UpdateDTFavFolder Start"
        Dim Param As System.Data.SQLite.SQLiteParameter
        Dim blnCloseCon As Boolean
        Dim blnCommit As Boolean
        Try
            If _daFavFolder.InsertCommand Is Nothing Then
                _daFavFolder.InsertCommand = New System.Data.SQLite.SQLiteCommand("INSERT INTO FavFolder(ID, Name, ParentID) VALUES (?, ?, ?)", ConPP)
                Param = _daFavFolder.InsertCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFavFolder.InsertCommand.Parameters.Add("@Name", DbType.StringFixedLength, 50, "Name")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFavFolder.InsertCommand.Parameters.Add("@ParentID", DbType.Int32, 4, "ParentID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
            End If
            ' ID is bound last, from the Original version, to match the trailing WHERE clause, so
            ' a folder whose ID was edited still updates its stored row.
            If _daFavFolder.UpdateCommand Is Nothing Then
                _daFavFolder.UpdateCommand = New System.Data.SQLite.SQLiteCommand("Update FavFolder Set Name = ?, ParentID = ? WHERE ID = ?", ConPP)
                Param = _daFavFolder.UpdateCommand.Parameters.Add("@Name", DbType.StringFixedLength, 50, "Name")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFavFolder.UpdateCommand.Parameters.Add("@ParentID", DbType.Int32, 4, "ParentID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Current
                End With
                Param = _daFavFolder.UpdateCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Original
                End With
            End If
            If _daFavFolder.DeleteCommand Is Nothing Then
                _daFavFolder.DeleteCommand = New System.Data.SQLite.SQLiteCommand("Delete FROM FavFolder WHERE ID = ?", ConPP)
                Param = _daFavFolder.DeleteCommand.Parameters.Add("@ID", DbType.Int64, 8, "ID")
                With Param
                    .Direction = ParameterDirection.Input
                    .SourceVersion = DataRowVersion.Original
                End With
            End If
            
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                blnCloseCon = True
            End If
            ' A caller-supplied transaction lets folder and favorite saves commit together. Only a
            ' transaction created here is committed, rolled back or disposed by this method.
            If dTrans Is Nothing Then
                dTrans = ConPP.BeginTransaction
                blnCommit = True
            End If
            _daFavFolder.InsertCommand.Transaction = dTrans
            _daFavFolder.DeleteCommand.Transaction = dTrans
            _daFavFolder.UpdateCommand.Transaction = dTrans
            If Rows Is Nothing Then
                _daFavFolder.Update(DirectCast(FavFolder, DataTable))
            Else
                _daFavFolder.Update(Rows)
            End If
            
            If blnCommit Then
                dTrans.Commit()
            End If
            If AcceptChanges Then
                If Rows Is Nothing Then
                    FavFolder.AcceptChanges()
                Else
                    For Each R As FavFolderRow In Rows
                        If R.RowState <> DataRowState.Deleted AndAlso R.RowState <> DataRowState.Detached Then R.AcceptChanges()
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            If AcceptChanges Then
                If Rows Is Nothing Then
                    FavFolder.RejectChanges()
                Else
                    For Each R As FavFolderRow In Rows
                        If R.RowState <> DataRowState.Deleted AndAlso R.RowState <> DataRowState.Detached Then R.RejectChanges()
                    Next
                End If
            End If
            If blnCommit Then
                dTrans.Rollback()
            End If
            Throw New System.ApplicationException("dsPP.UpdateDTFavFolder Error!", ex)
        Finally
            Param = Nothing
            If blnCloseCon Then
                ConPP.Close()
            End If
            If blnCommit Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Set of links already visited by isOnlyOneParent. It is shared across the recursive calls of
    ''' one check.
    ''' </summary>
    Private ParentCategoriesRows As Collections.ObjectModel.Collection(Of ParentCategoriesRow)
    ''' <summary>
    ''' Returns False as soon as either lookup yields more than one row, and True when a lookup
    ''' yields none. When both yield exactly one, the walk recurses on the second result. It stops
    ''' with True on reaching the current row, RootParentCategoriesRow or a row already visited.
    ''' Example: a chain with one link per step that ends in zero links returns True.
    ''' </summary>
    Private Function isOnlyOneParent(ByVal ParentCategoriesRow As ParentCategoriesRow, ByVal RootParentCategoriesRow As ParentCategoriesRow, Optional ByVal blnInternalRecurse As Boolean = False) As Boolean
        Dim ChildParentCategoriesRows() As ParentCategoriesRow
        ' Only the outer call resets the visited set. The recursive calls pass True so they keep
        ' it.
        If Not blnInternalRecurse Then ParentCategoriesRows = New Collections.ObjectModel.Collection(Of ParentCategoriesRow)
        ChildParentCategoriesRows = ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat
        Select Case ChildParentCategoriesRows.GetUpperBound(0)
            Case 0
                ChildParentCategoriesRows = ChildParentCategoriesRows(0).CategoriesRowByParentCatParentCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat
                Select Case ChildParentCategoriesRows.GetUpperBound(0)
                    Case 0
                        ' The three checks end the recursion on cycles, and the visited set
                        ' ensures that no link is followed twice.
                        If Not (ParentCategoriesRow Is ChildParentCategoriesRows(0)) AndAlso Not (ParentCategoriesRow Is RootParentCategoriesRow) AndAlso Not (ParentCategoriesRows.Contains(ChildParentCategoriesRows(0))) Then
                            ParentCategoriesRows.Add(ChildParentCategoriesRows(0))
                            Return isOnlyOneParent(ChildParentCategoriesRows(0), RootParentCategoriesRow, True)
                        Else
                            Return True
                        End If
                    Case Is > 0
                        Return False
                    Case -1
                        Return True
                End Select
            Case Is > 0
                Return False
            Case -1
                Return True
        End Select
    End Function
End Class
