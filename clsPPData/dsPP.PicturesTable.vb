' Saves the Favorites table to SQLite, removes duplicate and dangling link rows from
' ParentCategories, CategoriesOfPictures and Thumbs, tests whether a category chain has a single
' parent, and defines the typed Pictures table. UpdateDTFavorites builds the Favorites adapter's
' commands on first use and opens a connection and a transaction only when none is supplied. It
' then commits or rolls back, and closes only what it opened itself. Some cleanup methods run SQL
' directly against the database; others only mark rows in the in-memory tables, and those changes
' reach the database on a later save. FindPCat and FindCatOPics compare against a row held in a
' field, so that field must be set before each Array.Find that uses them.
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports System.ComponentModel

Partial Public Class dsPP
    Inherits DataSet


    ''' <summary>
    ''' Visited-row list for isOnlyOneParent.
    ''' </summary>
    Private _VisitedParentCategories As Collections.ObjectModel.Collection(Of ParentCategoriesRow)

#Region "Methods"

#Region "Updates private Data"
    ''' <summary>
    ''' Writes pending Favorites changes through _daFav and returns True on success. Pass Rows to
    ''' save only those rows; leave it Nothing to save the whole table. A caller-supplied dTrans is
    ''' used but never committed, rolled back or disposed here; that stays the caller's job. When
    ''' none is passed, a transaction is created, committed and disposed here, and dTrans is reset
    ''' to Nothing before returning. Any failure is rethrown as an ApplicationException that wraps
    ''' the original exception.
    ''' </summary>
    Public Function UpdateDTFavorites(Optional ByRef dTrans As SQLiteTransaction = Nothing, _
                                      Optional ByRef Rows() As FavoritesRow = Nothing, _
                                      Optional ByVal AcceptChanges As Boolean = True) As Boolean
        Dim blnOpendCon As Boolean
        Dim blnTransSetHere As Boolean
        Dim p As SQLiteParameter
        Dim iUpdate As Integer

        ' Exits with the default False and writes nothing while _blnDontUpdate is set.
        If _blnDontUpdate Then Exit Function
        gStatus = "dsPP.UpdateDTFavorites Start"
        Try
            With _daFav
                ' The commands are created once and kept on the adapter, so later calls reuse
                ' them. The placeholders are positional "?", so the order of Parameters.Add must
                ' match the order of the columns in the SQL text.
                If .InsertCommand Is Nothing Then
                    .InsertCommand = New System.Data.SQLite.SQLiteCommand( _
                        "INSERT INTO Favorites(FolderID, ID, File, PictureID, NodePath) VALUES (?, ?, ?, ?, ?)" _
                        , ConPP)
                    p = .InsertCommand.Parameters.Add("@FolderID", System.Data.DbType.Int32, 4, "FolderID")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Current
                    p = .InsertCommand.Parameters.Add("@ID", System.Data.DbType.Int64, 8, "ID")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Current
                    p = .InsertCommand.Parameters.Add("@File", System.Data.DbType.String, 0, "File")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Current
                    p = .InsertCommand.Parameters.Add("@PictureID", System.Data.DbType.Int64, 8, "PictureID")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Current
                    p = .InsertCommand.Parameters.Add("@NodePath", System.Data.DbType.StringFixedLength, 255, "NodePath")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Current
                End If

                If .UpdateCommand Is Nothing Then
                    .UpdateCommand = New System.Data.SQLite.SQLiteCommand( _
                        "Update Favorites Set FolderID = ?, File = ?, PictureID = ?, NodePath = ? WHERE ID = ?", _
                        ConPP)
                    p = .UpdateCommand.Parameters.Add("@FolderID", System.Data.DbType.Int32, 4, "FolderID")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Current
                    p = .UpdateCommand.Parameters.Add("@File", System.Data.DbType.String, 0, "File")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Current
                    p = .UpdateCommand.Parameters.Add("@PictureID", System.Data.DbType.Int64, 8, "PictureID")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Current
                    p = .UpdateCommand.Parameters.Add("@NodePath", System.Data.DbType.StringFixedLength, 255, "NodePath")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Current
                    ' ID is bound to the Original version, so a row whose ID was edited in memory
                    ' still finds its stored record.
                    p = .UpdateCommand.Parameters.Add("@ID", System.Data.DbType.Int32, 4, "ID")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Original
                End If

                If .DeleteCommand Is Nothing Then
                    .DeleteCommand = New System.Data.SQLite.SQLiteCommand( _
                        "Delete FROM Favorites WHERE ID = ?", ConPP)
                    ' Deleted rows have no Current version, so the key must be read from Original.
                    p = .DeleteCommand.Parameters.Add("@ID", System.Data.DbType.Int64, 8, "ID")
                    p.Direction = System.Data.ParameterDirection.Input
                    p.SourceVersion = System.Data.DataRowVersion.Original
                End If
                ' The connection is opened only if it was closed, and blnOpendCon records that, so
                ' the Finally block closes only a connection opened here.
                If ConPP.State = System.Data.ConnectionState.Closed Then
                    ConPP.Open()
                    blnOpendCon = True
                End If
                If dTrans Is Nothing Then
                    dTrans = ConPP.BeginTransaction
                    blnTransSetHere = True
                End If
                ' All three commands are bound to the same transaction, so inserts, updates and
                ' deletes commit or roll back together.
                .InsertCommand.Transaction = dTrans
                .DeleteCommand.Transaction = dTrans
                .UpdateCommand.Transaction = dTrans
                ' Table updaten, wenn keine asr übergeben einfach alles updaten
                If Rows Is Nothing Then
                    ' The cast selects the DbDataAdapter.Update overloads that take a DataTable or
                    ' a DataRow array.
                    iUpdate = CType(_daFav, System.Data.Common.DbDataAdapter).Update(Favorites)
                Else
                    iUpdate = CType(_daFav, System.Data.Common.DbDataAdapter).Update(Rows)
                End If
                ' The commit happens here only for a transaction created here; with a caller's
                ' transaction, nothing is durable until the caller commits.
                If blnTransSetHere Then dTrans.Commit()
                ' Deleted and Detached rows are skipped, so AcceptChanges runs only on rows that
                ' still belong to the table.
                If AcceptChanges Then
                    If Rows Is Nothing Then
                        Favorites.AcceptChanges()
                    Else
                        For Each r As FavoritesRow In Rows
                            If r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Detached Then r.AcceptChanges()
                        Next
                    End If
                End If
                UpdateDTFavorites = True
            End With
        Catch ex As Exception
            ' In-memory changes are discarded only when AcceptChanges was requested. Otherwise the
            ' rows keep their pending state, so a caller that passed False can retry the save.
            If AcceptChanges Then
                If Rows Is Nothing Then
                    Favorites.RejectChanges()
                Else
                    For Each r As FavoritesRow In Rows
                        If r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Detached Then r.RejectChanges()
                    Next
                End If
            End If
            ' A caller's transaction is not rolled back here; the wrapped exception lets the
            ' caller decide.
            If blnTransSetHere Then dTrans.Rollback()
            Throw New ApplicationException("dsPP.UpdateDTFavorites Error!", ex)
        Finally
            p = Nothing
            ' The connection is closed only if it was opened above, and the transaction is
            ' disposed only if it was created above. Resetting dTrans to Nothing keeps the
            ' caller's ByRef variable from pointing at a disposed transaction.
            If blnOpendCon Then ConPP.Close()
            If blnTransSetHere Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try

    End Function
#End Region

#Region "Methods to keep the datbaes clean"
    Public Sub RemoveNonExistentEntrysFROMParentCategories()
        Dim sCmd As String
        ' Deletes link rows whose CategoryID or ParentCategoryID matches no Categories.ID. It runs
        ' directly on the database with no transaction, and the in-memory ParentCategories table
        ' is left as it was.
        sCmd = "DELETE FROM ParentCategories " _
            & "WHERE CategoryID Not IN (Select ID FROM Categories) " _
            & "OR ParentCategoryID Not IN (Select ID FROM Categories)"
        Me.ExecuteCommand(sCmd, Nothing)

    End Sub
    ''' <summary>
    ''' For each CategoriesOfPictures row (the given Rows, or the whole table), asks the database
    ''' whether another stored row has the same PictureID and CategoryID. A duplicate row that was
    ''' Added is dropped from the table. A Modified one is reverted to its original values. An
    ''' Unchanged one is deleted only when a stored duplicate has a smaller ID, so the lowest ID
    ''' survives. For example, with stored IDs 5 and 9 for one pair, row 5 finds no smaller ID and
    ''' stays, and row 9 finds 5 and is marked Deleted.
    ''' </summary>
    Public Sub RemoveDoubleEntriesFromCatOPics(Optional ByRef Rows() As CategoriesOfPicturesRow = Nothing, _
                                               Optional ByRef DTrans As SQLiteTransaction = Nothing)
        Dim e() As DataRow = {}
        Dim dr As CategoriesOfPicturesRow
        Dim sFind As String
        Dim iCount As Integer

        ' EnforceConstraints on the whole dataset is set to False and is still False when the
        ' method returns.
        EnforceConstraints = False
        Dim i As Integer
        ' The bound is re-read on every pass, so the loop sees the table shrink after RemoveAt.
        While i < If(Rows IsNot Nothing, Rows.Length, CategoriesOfPictures.Rows.Count)
            dr = If(Rows Is Nothing, CategoriesOfPictures(i), Rows(i))
            If dr.RowState <> DataRowState.Deleted AndAlso dr.RowState <> DataRowState.Detached Then
                ' The count comes from the database, so rows that exist only in memory are never
                ' counted as duplicates of each other.
                sFind = "Select count(*) FROM CategoriesOfPictures " _
                        & "WHERE PictureID = " & dr.PictureID _
                        & " AND CategoryID = " & dr.CategoryID _
                        & " AND ID <> " & dr.ID
                iCount = Me.ExecuteScalarInt(sFind, DTrans)
                If iCount > 0 Then
                    If dr.RowState = DataRowState.Added Then
                        If Rows Is Nothing Then
                            ' RemoveAt shifts later rows down one index. The i -= 1 cancels the i
                            ' += 1 at the end, so the row that moved into slot i is checked next.
                            CategoriesOfPictures.Rows.RemoveAt(i)
                            i -= 1
                        Else
                            ' With a supplied array the length does not change, so the slot is
                            ' cleared instead. Because Rows is ByRef, the caller's array no longer
                            ' holds the removed row.
                            CategoriesOfPictures.Rows.Remove(dr)
                            Rows(i) = Nothing
                        End If
                    ElseIf dr.RowState = DataRowState.Modified Then
                        dr.RejectChanges()
                    Else
                        ' The extra "ID <" condition limits the count to stored duplicates with a
                        ' smaller ID, which is what lets the lowest ID stay.
                        If Me.ExecuteScalarInt(sFind & " AND ID < " & dr.ID, DTrans) > 0 Then dr.Delete()
                    End If

                End If
            End If
            i += 1
        End While
    End Sub
    ''' <summary>
    ''' Removes duplicates in memory only: for each live row, every other row with the same
    ''' PictureID and CategoryID is marked Deleted. The DELETEs reach the database on the next save
    ''' of CategoriesOfPictures. Rows already marked Deleted are skipped, and Select returns only
    ''' current rows, so within each pair the row met first in table order is kept.
    ''' </summary>
    Public Sub DeleteDoubleEntriesFromCatOPics(Optional ByRef DTrans As SQLiteTransaction = Nothing)
        Dim e() As DataRow = {}
        Dim dr As CategoriesOfPicturesRow
        Dim sFind As String
        Dim i As Integer
        Dim DelRows() As CategoriesOfPicturesRow

        EnforceConstraints = False
        While i < CategoriesOfPictures.Rows.Count - 1
            dr = CategoriesOfPictures(i)
            If dr.RowState <> DataRowState.Deleted AndAlso dr.RowState <> DataRowState.Detached Then
                ' The filter is a DataTable expression, not SQL, and the "ID <>" condition keeps
                ' the current row out of its own result.
                sFind = "PictureID = " & dr.PictureID _
                        & " AND CategoryID = " & dr.CategoryID _
                        & " AND ID <> " & dr.ID
                DelRows = CType(CategoriesOfPictures.Select(sFind), CategoriesOfPicturesRow())
                For Each Row As CategoriesOfPicturesRow In DelRows
                    Row.Delete()
                Next
            End If
            i += 1
        End While
    End Sub
    ''' <summary>
    ''' Predicate for Array.Find that matches rows with the same PictureID and CategoryID as
    ''' _SearchedCatOPicsRow. The row to match is passed through that field because Predicate(Of T)
    ''' takes a single argument.
    ''' </summary>
    Private Function FindCatOPics(ByVal CatOPicsRow As DataRow) As Boolean
        If CInt(CatOPicsRow.Item("PictureID")) = CInt(_SearchedCatOPicsRow.Item("PictureID")) And _
            CInt(CatOPicsRow.Item("CategoryID")) = CInt(_SearchedCatOPicsRow.Item("CategoryID")) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Predicate for Array.Find that matches ParentCategories rows with the same CategoryID and
    ''' ParentCategoryID as _SearchedPCatRow, which must be set before each search.
    ''' </summary>
    Private Function FindPCat(ByVal PCatRow As DataRow) As Boolean
        If CInt(PCatRow.Item("CategoryID")) = CInt(_SearchedPCatRow.Item("CategoryID")) And _
            CInt(PCatRow.Item("ParentCategoryID")) = _
            CInt(_SearchedPCatRow.Item("ParentCategoryID")) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes duplicate ParentCategories rows directly in the database. Within each (CategoryID,
    ''' ParentCategoryID) pair, the first row returned by the query is kept. Despite its name,
    ''' RemoveRows collects the rows that are kept, and every later row matching one of them is
    ''' deleted by ID.
    ''' </summary>
    Public Sub RemoveDoubleEntriesFromParentCategories()
        Dim RemoveRows() As DataRow = {}
        Dim ParentCatTable As DataTable
        Dim sCmd As String
        Dim Row As DataRow

        ' The two IN tests are independent: a row qualifies when some other row shares its
        ' CategoryID and some other row shares its ParentCategoryID, not necessarily the same row.
        ' The result can therefore include rows that are not duplicates, and the loop sorts them
        ' out.
        sCmd = "Select * FROM ParentCategories AS P0 " _
            & "WHERE CategoryID IN(Select CategoryID FROM ParentCategories AS P1 " _
            & "WHERE P1.ID <> P0.ID) " _
            & " AND ParentCategoryID IN (Select ParentCategoryID FROM ParentCategories AS P2 " _
            & "WHERE P2.ID <> P0.ID)"

        ParentCatTable = Me.GetDataTable(sCmd, Nothing, Nothing)
        For Each Row In ParentCatTable.Rows
            _SearchedPCatRow = Row
            ' Example: the query returns ID 3 (7, 2), ID 8 (7, 2) and ID 11 (7, 4). Row 3 is kept,
            ' row 8 matches row 3 and is deleted, and row 11 matches nothing and is kept. There is
            ' no ORDER BY, so which duplicate survives follows the order the query returns.
            If Array.Find(Of DataRow)(RemoveRows, AddressOf FindPCat) IsNot Nothing Then
                sCmd = "Delete FROM ParentCategories WHERE ID = " & CStr(Row.Item("ID"))
                Me.ExecuteCommand(sCmd, Nothing)
            Else
                ' On the initial empty array GetUpperBound(0) is -1, so the first ReDim creates
                ' one slot at index 0.
                ReDim Preserve RemoveRows(RemoveRows.GetUpperBound(0) + 1)
                RemoveRows(RemoveRows.GetUpperBound(0)) = Row
            End If
        Next

    End Sub
    ''' <summary>
    ''' Deletes Thumbs rows directly in the database when an earlier returned row has the same
    ''' PictureID and Size, so the first row of each pair is kept. Pairs already seen are stored as
    ''' the columns of a two-row array.
    ''' </summary>
    Public Sub RemoveDoubleEntriesFromThumbs()
        Dim dt As DataTable

        ' The array has two rows (PictureID and Size) and no columns. GetUpperBound(1) is -1, so
        ' the inner loop does nothing on the first record.
        Dim PicturesIDWitSize(1, -1) As Integer
        Dim sCmd As String
        Dim Row As DataRow
        sCmd = "Select * FROM THUMBS AS T0 " _
            & "Where PictureID IN (Select PictureID FROM Thumbs as T1 " _
            & "Where T1.ID <> T0.ID AND T1.Size = " _
            & "T0.Size)"
        dt = Me.GetDataTable(sCmd, Nothing, Nothing)
        For Each Row In dt.Rows
            Dim blnFound As Boolean = False
            For j As Integer = 0 To PicturesIDWitSize.GetUpperBound(1)
                If PicturesIDWitSize(0, j) = CInt(Row.Item("PictureID")) AndAlso PicturesIDWitSize(1, j) = CInt(Row.Item("Size")) Then blnFound = True
            Next
            If blnFound Then
                sCmd = "Delete FROM Thumbs WHERE ID = " & CStr(Row.Item("ID"))
                Me.ExecuteCommand(sCmd, Nothing)
            Else
                ' ReDim Preserve can resize only the last dimension, which is why each pair is
                ' stored as a new column rather than a new row.
                ReDim Preserve PicturesIDWitSize(1, PicturesIDWitSize.GetUpperBound(1) + 1)
                PicturesIDWitSize(0, PicturesIDWitSize.GetUpperBound(1)) = CInt(Row.Item("PictureID"))
                PicturesIDWitSize(1, PicturesIDWitSize.GetUpperBound(1)) = CInt(Row.Item("Size"))
            End If
        Next
        Me.ExecuteCommand(sCmd, Nothing)
    End Sub
    ''' <summary>
    ''' Starting from a ParentCategories link row, reads every ParentCategories row of the category
    ''' reached through the relation named ParentCatCat_Cat. With none (upper bound -1) the result
    ''' is True, and with more than one it is False. With exactly one, it follows the relation named
    ''' ParentCatParentCat_Cat to the next category and applies the same test. The walk recurses
    ''' while each step has exactly one row. It stops with True when it returns to the start row,
    ''' when the start row is the root, or when it reaches a row already visited.
    ''' </summary>
    Private Function isOnlyOneParent(ByVal ParentCategoriesRow As ParentCategoriesRow, _
                                     ByVal RootParentCategoriesRow As ParentCategoriesRow, _
                                     Optional ByVal blnInternalRecurse As Boolean = False) _
        As Boolean
        ' _VisitedParentCategories holds the rows already visited on this walk. It is reset only on the
        ' outer call, so a second outer call made during a walk would wipe the first walk's list.
        If blnInternalRecurse = False Then _VisitedParentCategories = New Collections.ObjectModel.Collection(Of ParentCategoriesRow)
        Dim ParCatCats() As ParentCategoriesRow = _
            ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat
        ' GetUpperBound(0) is the row count minus one: 0 means exactly one row, and for example 2
        ' means three rows, which returns False.
        Select Case ParCatCats.GetUpperBound(0)
            Case Is = 0
                ParCatCats = _
                   ParCatCats(0).CategoriesRowByParentCatParentCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat
                Select Case ParCatCats.GetUpperBound(0)
                    Case Is = 0
                        If ParCatCats(0) Is ParentCategoriesRow OrElse _
                            ParentCategoriesRow Is RootParentCategoriesRow Then
                            Return True
                        End If
                        ' Stopping at a row already visited ends the recursion on cyclic category
                        ' links instead of looping forever.
                        If _VisitedParentCategories.Contains(ParCatCats(0)) Then
                            Return True
                        Else
                            _VisitedParentCategories.Add(ParCatCats(0))
                            Return isOnlyOneParent(ParCatCats(0), RootParentCategoriesRow, True)
                        End If
                    Case Is > 0
                        Return False
                    Case Is = -1
                        Return True
                End Select

            Case Is > 0
                Return False
            Case Is = -1
                Return True
        End Select

    End Function

#End Region

#End Region

    <Global.System.Serializable(), _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema"), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")> _
    Partial Public Class PicturesDataTable
        Inherits Global.System.Data.DataTable
        Implements Global.System.Collections.IEnumerable

        ''' <summary>
        ''' The column fields are set by InitClass on normal construction and by InitVars after
        ''' deserialization or Clone. The typed accessors return them without looking the column up
        ''' by name.
        ''' </summary>
        Private columnID As Global.System.Data.DataColumn

        Private columnFile As Global.System.Data.DataColumn

        Private columnComment As Global.System.Data.DataColumn

        Private columnDescription As Global.System.Data.DataColumn

        Private columnName As Global.System.Data.DataColumn

        Private columnDateLastChange As Global.System.Data.DataColumn

        Private columnDateCreated As Global.System.Data.DataColumn

        Private columnWidth As Global.System.Data.DataColumn

        Private columnHeight As Global.System.Data.DataColumn

        Private columnSize As Global.System.Data.DataColumn

        Private columnFlags As Global.System.Data.DataColumn

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub New()
            MyBase.New()
            Me.TableName = "Pictures"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New()
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            ' The base constructor restores the columns from the serialized data. InitVars then
            ' binds the column fields to them by name.
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property IDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnID
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property FileColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFile
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property CommentColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnComment
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property DescriptionColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDescription
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property NameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnName
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property DateLastChangeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDateLastChange
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property DateCreatedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDateCreated
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property WidthColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWidth
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property HeightColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnHeight
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property SizeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSize
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property FlagsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFlags
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Default Public ReadOnly Property Item(ByVal index As Integer) As PicturesRow
            Get
                ' The cast gives typed access. An index outside 0 to Count - 1 throws from the row
                ' collection.
                Return CType(Me.Rows(index), PicturesRow)
            End Get
        End Property

        Public Event PicturesRowChanging As PicturesRowChangeEventHandler
        Public Event PicturesRowChanged As PicturesRowChangeEventHandler
        Public Event PicturesRowDeleting As PicturesRowChangeEventHandler
        Public Event PicturesRowDeleted As PicturesRowChangeEventHandler

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overloads Sub AddPicturesRow(ByVal row As PicturesRow)
            Me.Rows.Add(row)
        End Sub

        ''' <summary>
        ''' The values are assigned by position through ItemArray, so their order must match the
        ''' column order created in InitClass: ID, File, Comment, Description, Name, DateLastChange,
        ''' DateCreated, Width, Height, Size, Flags. While the owning DataSet enforces constraints,
        ''' a duplicate ID or File makes Rows.Add throw.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overloads Function AddPicturesRow(ByVal ID As Long, ByVal File As String, ByVal Comment As String, ByVal Description As String, ByVal Name As String, ByVal DateLastChange As Date, ByVal DateCreated As Date, ByVal Width As Long, ByVal Height As Long, ByVal Size As Long, ByVal Flags As Long) As PicturesRow
            Dim rowPicturesRow As PicturesRow = CType(Me.NewRow, PicturesRow)
            Dim columnValuesArray() As Object = New Object() {ID, File, Comment, Description, Name, DateLastChange, DateCreated, Width, Height, Size, Flags}
            rowPicturesRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowPicturesRow)
            Return rowPicturesRow
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function FindByID(ByVal ID As Long) As PicturesRow
            ' Searches the primary key set up by Constraint1 on ID and returns Nothing when no row
            ' has that ID.
            Return CType(Me.Rows.Find(New Object() {ID}), PicturesRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overridable Function GetEnumerator() As Global.System.Collections.IEnumerator Implements Global.System.Collections.IEnumerable.GetEnumerator
            ' The enumerator yields the table's rows as DataRow objects.
            Return Me.Rows.GetEnumerator
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            ' The base Clone copies the schema into the table made by CreateInstance. InitVars
            ' re-reads the column fields by name, so they refer to the columns the clone actually
            ' holds.
            Dim cln As PicturesDataTable = CType(MyBase.Clone, PicturesDataTable)
            cln.InitVars()
            Return cln
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New PicturesDataTable
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Friend Sub InitVars()
            Me.columnID = MyBase.Columns("ID")
            Me.columnFile = MyBase.Columns("File")
            Me.columnComment = MyBase.Columns("Comment")
            Me.columnDescription = MyBase.Columns("Description")
            Me.columnName = MyBase.Columns("Name")
            Me.columnDateLastChange = MyBase.Columns("DateLastChange")
            Me.columnDateCreated = MyBase.Columns("DateCreated")
            Me.columnWidth = MyBase.Columns("Width")
            Me.columnHeight = MyBase.Columns("Height")
            Me.columnSize = MyBase.Columns("Size")
            Me.columnFlags = MyBase.Columns("Flags")
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Private Sub InitClass()
            ' Each DataColumn fixes its CLR type here. Every column except ID accepts DBNull.
            Me.columnID = New Global.System.Data.DataColumn("ID", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnID)
            Me.columnFile = New Global.System.Data.DataColumn("File", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFile)
            Me.columnComment = New Global.System.Data.DataColumn("Comment", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnComment)
            Me.columnDescription = New Global.System.Data.DataColumn("Description", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDescription)
            Me.columnName = New Global.System.Data.DataColumn("Name", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnName)
            Me.columnDateLastChange = New Global.System.Data.DataColumn("DateLastChange", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDateLastChange)
            Me.columnDateCreated = New Global.System.Data.DataColumn("DateCreated", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDateCreated)
            Me.columnWidth = New Global.System.Data.DataColumn("Width", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWidth)
            Me.columnHeight = New Global.System.Data.DataColumn("Height", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnHeight)
            Me.columnSize = New Global.System.Data.DataColumn("Size", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSize)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            ' The True argument makes Constraint1 the table's primary key, which FindByID depends
            ' on. Constraint2 makes File unique without being a key.
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnID}, True))
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint2", New Global.System.Data.DataColumn() {Me.columnFile}, False))
            Me.columnID.AllowDBNull = False
            Me.columnID.Unique = True
            Me.columnFile.Unique = True
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function NewPicturesRow() As PicturesRow
            Return CType(Me.NewRow, PicturesRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New PicturesRow(builder)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(PicturesRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            ' The base handler runs first. The typed event then carries the same row and action
            ' cast to PicturesRow.
            RaiseEvent PicturesRowChanged(Me, New PicturesRowChangeEvent(CType(e.Row, PicturesRow), e.Action))
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            ' Changing and Deleting events fire before the change is applied, so a handler can
            ' still read the row's previous values.
            RaiseEvent PicturesRowChanging(Me, New PicturesRowChangeEvent(CType(e.Row, PicturesRow), e.Action))
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent PicturesRowDeleted(Me, New PicturesRowChangeEvent(CType(e.Row, PicturesRow), e.Action))
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent PicturesRowDeleting(Me, New PicturesRowChangeEvent(CType(e.Row, PicturesRow), e.Action))
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub RemovePicturesRow(ByVal row As PicturesRow)
            ' Rows.Remove takes the row out of the table entirely instead of marking it Deleted. A
            ' later adapter update therefore sends no DELETE for it.
            Me.Rows.Remove(row)
        End Sub

    End Class

End Class
