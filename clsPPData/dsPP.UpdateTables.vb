' Writes the pending in-memory changes of four dsPP tables (ParentCategories, Pictures, Thumbs and
' FavFolder) back to the SQLite database through ConPP, with one method per table and the same
' sequence in each. On first use a method builds its adapter's insert, update and delete commands
' with positional parameters. It then opens the connection if it is closed and starts a
' transaction unless the caller passed one in. Next it runs the adapter's Update over the whole
' table or over a given row array, commits only a transaction it created, and then accepts the row
' changes. On failure it rejects the in-memory changes when AcceptChanges is set, rolls back its
' own transaction and rethrows the error wrapped in an ApplicationException. A caller can thread
' one transaction through several of these methods to make their writes atomic together, and every
' method does nothing while _blnDontUpdate is set.
Option Strict Off
Option Explicit On

Imports System.Data.SQLite
Imports System.Windows.Forms
Imports LibBrabeTro

Partial Public Class dsPP
    Inherits System.Data.DataSet

    ''' <summary>
    ''' Saves ParentCategories changes: the whole table when rows is Nothing, otherwise only the
    ''' given rows. Returns True after a successful write and False when _blnDontUpdate is set,
    ''' because Nothing converts to False for a Boolean result. Any failure is rethrown as an
    ''' ApplicationException that holds the original exception as its inner exception. A transaction
    ''' passed in through dTrans is used but never committed, rolled back or disposed here, so
    ''' finishing it stays the caller's job.
    ''' </summary>
    Public Function UpdateDTParentCat(Optional ByRef dTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByRef rows() As ParentCategoriesRow = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        ' blnOpend and blnTrans record whether this call opened the connection or created the
        ' transaction, so the Finally block undoes only what this call set up and leaves a
        ' caller's open connection or transaction alone.
        Dim blnOpend As Boolean
        Dim blnTrans As Boolean
        If _blnDontUpdate Then Return Nothing
        'Update Changes in Categories
        ClsGlobal.gStatus = "dsPP.UpdateDTParentCat Start"
        ' ParamX is only a scratch handle for configuring each parameter right after it is added;
        ' the commands keep their own references.
        Dim ParamX As SQLiteParameter
        Try
            With _daParentCat
                ' Commands are built only once per adapter, on the first call; later calls reuse
                ' them and only rebind the transaction, so an edit to the SQL below does not reach
                ' an adapter that already holds its commands.
                Dim xTest As Object = .InsertCommand
                'Setup Insert Command
                If xTest Is Nothing Then
                    ' The placeholders are positional question marks, so parameters must be added
                    ' in exactly the column order of the VALUES list; the @ names only label them,
                    ' and the last argument of Add binds each one to its source column in the row.
                    .InsertCommand = New SQLiteCommand("INSERT INTO ParentCategories(ID, CategoryID, ParentCategoryID, Folder, Options) VALUES (?, ?, ?, ?, ?)", ConPP)
                    ParamX = .InsertCommand.Parameters.Add("@ID", System.Data.DbType.Int32, 4, "ID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@CategoryID", System.Data.DbType.Int32, 4, "CategoryID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@ParentCategoryID", System.Data.DbType.Int32, 4, "ParentCategoryID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@Folder", System.Data.DbType.StringFixedLength, 255, "Folder")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@Options", System.Data.DbType.Int64, 8, "Options")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                End If
                xTest = .UpdateCommand
                'Setup Update Command
                If xTest Is Nothing Then
                    ' ID is added last because its placeholder in the WHERE clause comes after the
                    ' four SET placeholders; reordering the SQL without reordering the Add calls
                    ' would write values into the wrong columns.
                    .UpdateCommand = New SQLiteCommand("Update ParentCategories SET CategoryID = ?, ParentCategoryID = ?, Folder = ?, Options = ? WHERE ID = ?", ConPP)
                    ParamX = .UpdateCommand.Parameters.Add("@CategoryID", System.Data.DbType.Int32, 4, "CategoryID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .UpdateCommand.Parameters.Add("@ParentCategoryID", System.Data.DbType.Int32, 4, "ParentCategoryID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .UpdateCommand.Parameters.Add("@Folder", System.Data.DbType.StringFixedLength, 255, "Folder")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .UpdateCommand.Parameters.Add("@Options", System.Data.DbType.Int64, 8, "Options")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ' The row is located by its Original ID, the key it was loaded with. Example:
                    ' a row loaded with ID 5 whose Folder was edited produces the update with
                    ' WHERE ID = 5; ID itself is not in the SET list, so an edited ID is never
                    ' written.
                    ParamX = .UpdateCommand.Parameters.Add("@ID", System.Data.DbType.Int32, 4, "ID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Original
                End If
                xTest = .DeleteCommand
                'Setup Delete Command
                If xTest Is Nothing Then
                    ' The delete command reuses the single positional placeholder for the key, so
                    ' one parameter is enough.
                    .DeleteCommand = New SQLiteCommand("Delete FROM ParentCategories WHERE ID = ?", ConPP)
                    ParamX = .DeleteCommand.Parameters.Add("@ID", System.Data.DbType.Int32, 4, "ID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                End If
                'Open DB
                If ConPP.State = ConnectionState.Closed Then
                    ConPP.Open()
                    blnOpend = True
                End If
                'Create Transaction
                If dTrans Is Nothing Then
                    dTrans = ConPP.BeginTransaction
                    blnTrans = True
                End If
                'Set Transaction
                .InsertCommand.Transaction = dTrans
                .UpdateCommand.Transaction = dTrans
                .DeleteCommand.Transaction = dTrans
                'Update
                If rows Is Nothing Then
                    ' The adapter runs the insert, update or delete command for each row according
                    ' to its RowState and skips unchanged rows.
                    .Update(ParentCategories)
                Else
                    .Update(rows)
                End If
                'Commit
                If blnTrans Then dTrans.Commit()
                If AcceptChanges Then
                    If rows Is Nothing Then
                        ' With no row array the whole table is accepted, marking every remaining
                        ' row Unchanged.
                        ParentCategories.AcceptChanges()
                    Else
                        For Each xRow As ParentCategoriesRow In rows
                            ' AcceptChanges on a Deleted row would remove it from its table, and a
                            ' Detached row belongs to no table, so both states are passed over and
                            ' keep whatever state the adapter left them in.
                            If xRow.RowState = DataRowState.Deleted OrElse xRow.RowState = DataRowState.Detached Then Continue For
                            xRow.AcceptChanges()
                        Next
                    End If
                End If
            End With
            ' Returning inside Try still runs the Finally block, which closes a connection opened
            ' here and disposes a transaction created here.
            Return True
        Catch ex As Exception
            ' Rejection only happens when the caller asked for changes to be accepted; with
            ' AcceptChanges False the rows keep their pending edits so the caller can retry or
            ' reject them itself. Rejecting the whole table reverts every pending edit in
            ' ParentCategories, not only the row that failed.
            If AcceptChanges Then
                If rows Is Nothing Then
                    ParentCategories.RejectChanges()
                Else
                    For Each xRow As ParentCategoriesRow In rows
                        ' RejectChanges on a Deleted row would restore it, so skipping that state
                        ' leaves a row whose delete failed still marked Deleted in memory.
                        If xRow.RowState = DataRowState.Deleted OrElse xRow.RowState = DataRowState.Detached Then Continue For
                        xRow.RejectChanges()
                    Next
                End If
            End If
            ' Only a transaction created here is rolled back; a caller's transaction stays open
            ' for the caller to roll back, together with anything else it already wrote.
            If blnTrans Then dTrans.Rollback()
            Throw New ApplicationException("dsPP.UpdateDTParentCat Error!", ex)
        Finally
            ' Runs after success and failure alike.
            ParamX = Nothing
            If blnOpend Then ConPP.Close()
            ' Disposing dTrans and setting it to Nothing happen only for a transaction created
            ' here, so a caller who passed Nothing by reference gets Nothing back rather than a
            ' finished transaction.
            If blnTrans Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Saves a single Pictures row by wrapping it in a one-element array; dTrans is forwarded by
    ''' reference, so the callee's reset of a transaction it created reaches this caller too.
    ''' </summary>
    Public Function UpdateDTPictures(ByRef row As PicturesRow, Optional ByRef dTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        Return UpdateDTPictures(dTrans, New PicturesRow() {row}, AcceptChanges)
    End Function
    ''' <summary>
    ''' Saves Pictures changes with the same sequence as UpdateDTParentCat, using a 64-bit ID and
    ''' extra gStatus stages. Returns True on success and False when _blnDontUpdate is set; failures
    ''' are rethrown wrapped in an ApplicationException.
    ''' </summary>
    Public Function UpdateDTPictures(Optional ByRef dTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByRef rows() As PicturesRow = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        Dim blnOpend As Boolean
        Dim blnTrans As Boolean
        If _blnDontUpdate Then Return Nothing
        'Update Changes in Pictures
        ClsGlobal.gStatus = "dsPP.UpdateDTPictures Start"
        Dim ParamX As SQLiteParameter
        Try
            With _daPics
                Dim xTest As Object = .InsertCommand
                'Setup Insert Command
                If xTest Is Nothing Then
                    ' Eleven placeholders match the eleven parameters added below in the same
                    ' order; adding a column means changing both the SQL and the Add sequence at
                    ' the same position.
                    .InsertCommand = New SQLiteCommand("INSERT INTO Pictures (ID, File, Comment, Description, Name, DateLastChange, DateCreated, Width, Height, Size, Flags) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)", ConPP)
                    ParamX = .InsertCommand.Parameters.Add("@ID", System.Data.DbType.Int64, 8, "ID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@File", System.Data.DbType.StringFixedLength, 255, "File")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@Comment", System.Data.DbType.StringFixedLength, 1023, "Comment")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@Description", System.Data.DbType.StringFixedLength, 1023, "Description")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@Name", System.Data.DbType.StringFixedLength, 50, "Name")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@DateLastChange", System.Data.DbType.DateTime, 8, "DateLastChange")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@DateCreated", System.Data.DbType.DateTime, 8, "DateCreated")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@Width", System.Data.DbType.Int32, 4, "Width")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@Height", System.Data.DbType.Int32, 4, "Height")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@Size", System.Data.DbType.Int64, 8, "Size")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@Flags", System.Data.DbType.Int64, 8, "Flags")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                End If
                xTest = .UpdateCommand
                'Setup Update Command
                If xTest Is Nothing Then
                    ' The ten SET placeholders come first and ID fills the eleventh, the WHERE
                    ' placeholder, so ID is added last.
                    .UpdateCommand = New SQLiteCommand("UPDATE Pictures SET File = ?, Comment = ?, Description = ?, Name = ?, DateLastChange = ?, DateCreated = ?, Width = ?, Height = ?, Size = ?,Flags = ? WHERE ID = ?", ConPP)
                    ParamX = .UpdateCommand.Parameters.Add("@File", System.Data.DbType.StringFixedLength, 255, "File")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .UpdateCommand.Parameters.Add("@Comment", System.Data.DbType.StringFixedLength, 1023, "Comment")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .UpdateCommand.Parameters.Add("@Description", System.Data.DbType.StringFixedLength, 1023, "Description")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .UpdateCommand.Parameters.Add("@Name", System.Data.DbType.StringFixedLength, 50, "Name")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .UpdateCommand.Parameters.Add("@DateLastChange", System.Data.DbType.DateTime, 8, "DateLastChange")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .UpdateCommand.Parameters.Add("@DateCreated", System.Data.DbType.DateTime, 8, "DateCreated")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .UpdateCommand.Parameters.Add("@Width", System.Data.DbType.Int64, 8, "Width")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX.IsNullable = True
                    ParamX = .UpdateCommand.Parameters.Add("@Height", System.Data.DbType.Int64, 8, "Height")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX.IsNullable = True
                    ParamX = .UpdateCommand.Parameters.Add("@Size", System.Data.DbType.Int64, 8, "Size")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX.IsNullable = True
                    ParamX = .UpdateCommand.Parameters.Add("@Flags", System.Data.DbType.Int64, 8, "Flags")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ' The key is read from the Original version, so a row is updated under the ID
                    ' it was loaded with even if the in-memory ID changed.
                    ParamX = .UpdateCommand.Parameters.Add("@ID", System.Data.DbType.Int64, 8, "ID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Original
                End If
                'Setup Delete Command
                If .DeleteCommand Is Nothing Then
                    .DeleteCommand = New SQLiteCommand("DELETE FROM Pictures WHERE ID = ?", ConPP)
                    ParamX = .DeleteCommand.Parameters.Add("@ID", System.Data.DbType.Int64, 8, "ID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                End If
                ' Each gStatus assignment overwrites the previous one, so after a hang or a
                ' failure the value names the last stage this save started.
                ClsGlobal.gStatus = "dsPP.UpdateDTPictures Open Connection"
                'Open DB
                If ConPP.State = ConnectionState.Closed Then
                    ConPP.Open()
                    blnOpend = True
                End If
                ClsGlobal.gStatus = "dsPP.UpdateDTPictures Open Create Trans"
                'Create Transaction
                If dTrans Is Nothing Then
                    dTrans = ConPP.BeginTransaction
                    blnTrans = True
                    ClsGlobal.gStatus = "dsPP.UpdateDTPictures Open Trans Created"
                End If
                'Set Transaction
                .InsertCommand.Transaction = dTrans
                .UpdateCommand.Transaction = dTrans
                .DeleteCommand.Transaction = dTrans
                ClsGlobal.gStatus = "dsPP.UpdateDTPictures Open Update"
                'Update
                If rows Is Nothing Then
                    ' With no row array the whole Pictures table is sent, so every pending row in
                    ' it is written, not only those a single caller changed.
                    .Update(Pictures)
                Else
                    .Update(rows)
                End If
                'Commit
                If blnTrans Then
                    ClsGlobal.gStatus = "dsPP.UpdateDTPictures commit Transaction"
                    ' The commit gets its own status stage, so a hang during the commit can be
                    ' told apart from one inside Update.
                    dTrans.Commit()
                End If
                If AcceptChanges Then
                    ClsGlobal.gStatus = "dsPP.UpdateDTPictures Accept Changes"
                    If rows Is Nothing Then
                        Pictures.AcceptChanges()
                    Else
                        For Each xRow As PicturesRow In rows
                            If xRow.RowState = DataRowState.Deleted OrElse xRow.RowState = DataRowState.Detached Then Continue For
                            xRow.AcceptChanges()
                        Next
                    End If
                End If
            End With
            ' Assigning to the function name sets the result without leaving, so execution
            ' continues through Finally and the final status line before True is returned.
            UpdateDTPictures = True
        Catch ex As Exception
            If AcceptChanges Then
                If rows Is Nothing Then
                    ' As with the other tables, this only runs when AcceptChanges is True, and it
                    ' reverts all pending Pictures edits.
                    Pictures.RejectChanges()
                Else
                    For Each xRow As PicturesRow In rows
                        If xRow.RowState = DataRowState.Deleted OrElse xRow.RowState = DataRowState.Detached Then Continue For
                        xRow.RejectChanges()
                    Next
                End If
            End If
            ' A caller's transaction is left open; its other writes are neither committed nor
            ' undone here.
            If blnTrans Then dTrans.Rollback()
            Throw New ApplicationException("dsPP.UpdateDTPictures Error!", ex)
        Finally
            ParamX = Nothing
            If blnOpend Then ConPP.Close()
            If blnTrans Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try
        ' This is reached only on success, because the Catch always throws; a failed save leaves
        ' gStatus at the last stage reached inside the Try.
        ClsGlobal.gStatus = "dsPP.UpdateDTPictures Finished"
    End Function

    ''' <summary>
    ''' Saves Thumbs changes under a semaphore so that callers write one at a time. Unlike the other
    ''' methods it returns whether the adapter reported any affected rows. When the whole table is
    ''' being saved, it asks the user how to handle a SQLite error before giving up.
    ''' </summary>
    Public Function UpdateDTThumbs(Optional ByRef dTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByRef Rows() As ThumbsRow = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        Dim blnOpend As Boolean
        Dim blnTrans As Boolean
        ' blnChanges becomes the return value and stays False unless an Update call reports at
        ' least one affected row. Example: a save that inserts two thumbs gets 2 from Update and
        ' returns True.
        Dim blnChanges As Boolean
        ' A Static local in an instance method exists once per dsPP instance and is created on the
        ' first call. The initial count of 1 lets one caller in at a time; the larger maximum only
        ' caps how high Release may raise the count.
        Static semThumbs As New System.Threading.Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
        Try
            ' WaitOne sits inside the outer Try, so every path after it, including the early exit
            ' and any rethrown error, reaches the Release in the outer Finally.
            semThumbs.WaitOne()
            ' Exit Function still runs the outer Finally, which releases the semaphore, and the
            ' method returns False because blnChanges was never set.
            If _blnDontUpdate Then Exit Function
            'Update Changes in Thumbs with Semaphor
            ClsGlobal.gStatus = "dsPP.UpdateDTThumbs Start"
            Dim ParamX As SQLiteParameter
            Try
                With _daThumbs
                    Dim xTest As Object = .InsertCommand
                    'Setup Insert Command
                    If xTest Is Nothing Then
                        ' Four placeholders match four parameters in order. Thumb is bound with
                        ' DbType.Object, so the value held in the Thumb column is handed to the
                        ' provider as it is.
                        .InsertCommand = New SQLiteCommand("INSERT INTO Thumbs(ID, PictureID, Size, Thumb) VALUES (?, ?, ?, ?)", ConPP)
                        ParamX = .InsertCommand.Parameters.Add("@ID", System.Data.DbType.Int32, 4, "ID")
                        ParamX.Direction = System.Data.ParameterDirection.Input
                        ParamX.SourceVersion = System.Data.DataRowVersion.Current
                        ParamX = .InsertCommand.Parameters.Add("@PictureID", System.Data.DbType.Int32, 4, "PictureID")
                        ParamX.Direction = System.Data.ParameterDirection.Input
                        ParamX.SourceVersion = System.Data.DataRowVersion.Current
                        ParamX = .InsertCommand.Parameters.Add("@Size", System.Data.DbType.Int32, 4, "Size")
                        ParamX.Direction = System.Data.ParameterDirection.Input
                        ParamX.SourceVersion = System.Data.DataRowVersion.Current
                        ParamX = .InsertCommand.Parameters.Add("@Thumb", System.Data.DbType.Object, 0, "Thumb")
                        ParamX.Direction = System.Data.ParameterDirection.Input
                        ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    End If
                    xTest = .UpdateCommand
                    'Setup Update Command
                    If xTest Is Nothing Then
                        .UpdateCommand = New SQLiteCommand("Update Thumbs Set PictureID = ?, Size = ?, Thumb = ? WHERE ID = ?", ConPP)
                        ParamX = .UpdateCommand.Parameters.Add("@PictureID", System.Data.DbType.Int32, 4, "PictureID")
                        ParamX.Direction = System.Data.ParameterDirection.Input
                        ParamX.SourceVersion = System.Data.DataRowVersion.Current
                        ParamX = .UpdateCommand.Parameters.Add("@Size", System.Data.DbType.Int32, 4, "Size")
                        ParamX.Direction = System.Data.ParameterDirection.Input
                        ParamX.SourceVersion = System.Data.DataRowVersion.Current
                        ParamX = .UpdateCommand.Parameters.Add("@Thumb", System.Data.DbType.Object, 0, "Thumb")
                        ParamX.Direction = System.Data.ParameterDirection.Input
                        ParamX.SourceVersion = System.Data.DataRowVersion.Current
                        ' ID fills the WHERE placeholder after the three SET values and comes from
                        ' the Original version, so a row is updated under the ID it was loaded
                        ' with.
                        ParamX = .UpdateCommand.Parameters.Add("@ID", System.Data.DbType.Int32, 4, "ID")
                        ParamX.Direction = System.Data.ParameterDirection.Input
                        ParamX.SourceVersion = System.Data.DataRowVersion.Original
                    End If
                    xTest = .DeleteCommand
                    'Setup Delete Command
                    If xTest Is Nothing Then
                        .DeleteCommand = New SQLiteCommand("Delete FROM Thumbs WHERE ID = ?", ConPP)
                        ParamX = .DeleteCommand.Parameters.Add("@ID", System.Data.DbType.Int32, 4, "ID")
                        ParamX.Direction = System.Data.ParameterDirection.Input
                        ' The delete key is also read from the Original version of the row.
                        ParamX.SourceVersion = System.Data.DataRowVersion.Original
                    End If
                    'Open DB
                    If ConPP.State = ConnectionState.Closed Then
                        ConPP.Open()
                        blnOpend = True
                    End If
                    'Create Transaction
                    If dTrans Is Nothing Then
                        dTrans = ConPP.BeginTransaction
                        blnTrans = True
                    End If
                    'Set Transaction
                    .InsertCommand.Transaction = dTrans
                    .DeleteCommand.Transaction = dTrans
                    .UpdateCommand.Transaction = dTrans
                    'Update
                    If Rows Is Nothing Then
                        ' The loop exists only to allow Retry: each pass calls Update once, and
                        ' every path other than Continue Do leaves it through Exit Do or an
                        ' exception.
                        Do
                            Try
                                ' Update can fail partway through the table. Rows written before
                                ' the failing row remain written inside the still-open
                                ' transaction, and a retry sends the table again within that same
                                ' transaction.
                                If .Update(Thumbs) > 0 Then blnChanges = True
                                Exit Do
                            Catch ex As SQLiteException
                                Try
                                    ' Logging has its own empty Try, so a failing logger cannot
                                    ' replace the SQLite error being handled.
                                    ClsGlobal.gLog.WriteException(ex, System.Diagnostics.TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "dsPP.UpdateDTThumbs", False))
                                Catch
                                End Try
                                ' A Misuse error is logged and then passed on to the outer
                                ' handler. No dialog is shown and nothing is committed.
                                If ex.ErrorCode = SQLiteErrorCode.Misuse Then
                                    ' The bare Throw passes the exception on with its original
                                    ' stack trace intact.
                                    Throw
                                Else
                                    ' Abort rethrows into the outer handler, which rejects, rolls
                                    ' back and wraps the error. Retry runs Update again inside the
                                    ' same transaction. Ignore falls through to Exit Do and
                                    ' commits whatever this transaction already wrote, with
                                    ' blnChanges left False and unwritten rows left pending.
                                    Dim x As DialogResult = MessageBox.Show(ex.Message, "Error", MessageBoxButtons.AbortRetryIgnore)
                                    If x = DialogResult.Abort Then
                                        ' Throw ex restarts the stack trace at this line, unlike
                                        ' the bare Throw above; the outer Catch still receives the
                                        ' same SQLiteException as its inner exception.
                                        Throw ex
                                    ElseIf x = DialogResult.Retry Then
                                        Continue Do
                                    Else
                                        ' Clearing AcceptChanges also skips Thumbs.AcceptChanges
                                        ' after the commit, and it stops the outer Catch from
                                        ' rejecting changes if the commit itself then fails.
                                        AcceptChanges = False
                                    End If
                                End If
                            End Try
                            Exit Do
                        Loop
                    Else
                        ' With a row array there is no logging and no retry dialog; any error goes
                        ' straight to the outer handler.
                        If .Update(Rows) > 0 Then blnChanges = True
                    End If
                    'Commit
                    If blnTrans Then dTrans.Commit()
                    If AcceptChanges Then
                        If Rows Is Nothing Then
                            Thumbs.AcceptChanges()
                        Else
                            For Each xRow As ThumbsRow In Rows
                                ' AcceptChanges on a Deleted row would remove it from the table,
                                ' and a Detached row has no table, so both states are passed over.
                                If xRow.RowState = DataRowState.Deleted OrElse xRow.RowState = DataRowState.Detached Then Continue For
                                xRow.AcceptChanges()
                            Next
                        End If
                    End If
                End With
            Catch ex As Exception
                ' Rejection is skipped when the caller passed AcceptChanges False or the user
                ' chose Ignore, so pending edits survive a failure in those cases.
                If AcceptChanges Then
                    If Rows Is Nothing Then
                        Thumbs.RejectChanges()
                    Else
                        For Each xRow As ThumbsRow In Rows
                            If xRow.RowState = DataRowState.Deleted OrElse xRow.RowState = DataRowState.Detached Then Continue For
                            xRow.RejectChanges()
                        Next
                    End If
                End If
                ' Rolls back only a transaction created here, which also undoes rows written
                ' before a Retry or before the failing row.
                If blnTrans Then dTrans.Rollback()
                Throw New ApplicationException("dsPP.UpdateDTThumbs Error!", ex)
            Finally
                ' This inner Finally closes the connection and disposes the transaction before the
                ' outer Finally releases the semaphore.
                ParamX = Nothing
                If blnOpend Then ConPP.Close()
                If blnTrans Then
                    dTrans.Dispose()
                    dTrans = Nothing
                End If
            End Try
        Finally
            ' Because the release comes last, the next waiting caller starts only after this call
            ' has closed a connection it opened and disposed a transaction it created.
            semThumbs.Release()
        End Try
        ' True only when Update reported at least one affected row.
        ' False when nothing changed, when the user ignored an error, or when _blnDontUpdate is
        ' set.
        Return blnChanges
    End Function
    ''' <summary>
    ''' Saves FavFolder changes with the same sequence as UpdateDTParentCat. Returns True on success
    ''' and False when _blnDontUpdate is set, and wraps any failure in an ApplicationException.
    ''' </summary>
    Public Function UpdateDTFavFolder(Optional ByRef dTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByRef Rows() As FavFolderRow = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        Dim blnOpend As Boolean
        Dim blnTrans As Boolean
        If _blnDontUpdate Then Return Nothing
        'Update Changes in FavFolder
        ClsGlobal.gStatus = "dsPP.UpdateDTFavFolder Start"
        Dim ParamX As SQLiteParameter
        Try
            With _daFavFolder
                Dim xTest As Object = .InsertCommand
                'Setup Insert Command
                If xTest Is Nothing Then
                    ' Three placeholders match three parameters added in the same order: ID, Name,
                    ' ParentID.
                    .InsertCommand = New SQLiteCommand("INSERT INTO FavFolder(ID, Name, ParentID) VALUES (?, ?, ?)", ConPP)
                    ParamX = .InsertCommand.Parameters.Add("@ID", System.Data.DbType.Int32, 4, "ID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@Name", System.Data.DbType.StringFixedLength, 50, "Name")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .InsertCommand.Parameters.Add("@ParentID", System.Data.DbType.Int32, 4, "ParentID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                End If
                xTest = .UpdateCommand
                'Setup Update Command
                If xTest Is Nothing Then
                    .UpdateCommand = New SQLiteCommand("Update FavFolder Set Name = ?, ParentID = ? WHERE ID = ?", ConPP)
                    ParamX = .UpdateCommand.Parameters.Add("@Name", System.Data.DbType.StringFixedLength, 50, "Name")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ParamX = .UpdateCommand.Parameters.Add("@ParentID", System.Data.DbType.Int32, 4, "ParentID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Current
                    ' ID comes last to fill the WHERE placeholder and is read from the Original
                    ' version, so the folder is updated under the ID it was loaded with.
                    ParamX = .UpdateCommand.Parameters.Add("@ID", System.Data.DbType.Int32, 4, "ID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Original
                End If
                xTest = .DeleteCommand
                'Setup Delete Command
                If xTest Is Nothing Then
                    .DeleteCommand = New SQLiteCommand("Delete FROM FavFolder WHERE ID = ?", ConPP)
                    ' The delete key is read from the Original version of the row's ID.
                    ParamX = .DeleteCommand.Parameters.Add("@ID", System.Data.DbType.Int64, 8, "ID")
                    ParamX.Direction = System.Data.ParameterDirection.Input
                    ParamX.SourceVersion = System.Data.DataRowVersion.Original
                End If
                'Open DB
                If ConPP.State = ConnectionState.Closed Then
                    ConPP.Open()
                    blnOpend = True
                End If
                'Create Transaction
                If dTrans Is Nothing Then
                    dTrans = ConPP.BeginTransaction
                    blnTrans = True
                End If
                'Set Transaction
                .InsertCommand.Transaction = dTrans
                .DeleteCommand.Transaction = dTrans
                .UpdateCommand.Transaction = dTrans
                'Update
                If Rows Is Nothing Then
                    ' With no row array the whole FavFolder table is written, including pending
                    ' rows that other callers changed.
                    .Update(FavFolder)
                Else
                    .Update(Rows)
                End If
                'Commit
                If blnTrans Then dTrans.Commit()
                If AcceptChanges Then
                    If Rows Is Nothing Then
                        FavFolder.AcceptChanges()
                    Else
                        For Each xRow As FavFolderRow In Rows
                            ' Deleted and Detached rows are passed over, as in the other tables.
                            If xRow.RowState = DataRowState.Deleted OrElse xRow.RowState = DataRowState.Detached Then Continue For
                            xRow.AcceptChanges()
                        Next
                    End If
                End If
            End With
            Return True
        Catch ex As Exception
            ' With AcceptChanges True, a failure reverts every pending FavFolder edit, or only the
            ' passed rows, to their original values.
            If AcceptChanges Then
                If Rows Is Nothing Then
                    FavFolder.RejectChanges()
                Else
                    For Each xRow As FavFolderRow In Rows
                        If xRow.RowState = DataRowState.Deleted OrElse xRow.RowState = DataRowState.Detached Then Continue For
                        xRow.RejectChanges()
                    Next
                End If
            End If
            ' A caller's transaction is left for the caller to roll back.
            If blnTrans Then dTrans.Rollback()
            Throw New ApplicationException("dsPP.UpdateDTFavFolder Error!", ex)
        Finally
            ParamX = Nothing
            If blnOpend Then ConPP.Close()
            ' Only a transaction created here is disposed, and the caller's ByRef variable is
            ' reset to Nothing.
            If blnTrans Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try
    End Function
End Class
