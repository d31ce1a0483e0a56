' Writes pending changes of the ParentCategories, Pictures and Thumbs tables of this data set back
' to an SQLite database through their data adapters. Each update method builds its adapter's
' insert, update and delete commands on first use and keeps them on the adapter for later calls.
' It then opens the shared ConPP connection if it is closed and runs the adapter inside a
' transaction, which it either receives from the caller or creates and commits itself. Afterwards
' it accepts the in-memory changes, or on failure rejects them, and wraps any error in an
' ApplicationException. A caller can pass one transaction to several of these methods to save them
' as one unit, and gStatus records the step each method has reached.
Option Strict Off
Option Explicit On

Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports System.Data.SQLite
Imports System.Windows.Forms

Partial Class dsPP
    Inherits DataSet

#Region "ParentCategories"
    ''' <summary>
    ''' Saves either the whole ParentCategories table or only the given rows, and returns True once
    ''' the adapter run and any own commit succeeded; failures never return False but throw an
    ''' ApplicationException.
    ''' </summary>
    Public Function UpdateDTParentCat(Optional ByRef dTrans As SQLiteTransaction = Nothing, Optional ByRef rows() As dsPP.ParentCategoriesRow = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        ' With _blnDontUpdate set, nothing is written and the function returns its default False,
        ' so False always means the save was skipped.
        If _blnDontUpdate Then Exit Function
        Dim blnClosed As Boolean, blnTrans As Boolean

        gStatus = "dsPP.UpdateDTParentCat Start"
        Dim _Parameter As SQLiteParameter
        Try
            'InsertCommand
            With _daParentCat
                ' The commands are built only once, bound to ConPP, and reused by every later call
                ' through the same adapter.
                If .InsertCommand Is Nothing Then
                    ' The ? marks are filled by position, so the parameters must be added in the
                    ' same order as the columns in the statement; the @ names do not select the
                    ' slot.
                    .InsertCommand = New SQLiteCommand("INSERT INTO ParentCategories(ID, CategoryID, ParentCategoryID, Folder, Options) VALUES (?, ?, ?, ?, ?)", ConPP)
                    ' Each parameter reads its value from the named column of the row being saved;
                    ' Current means the values as edited in memory.
                    _Parameter = .InsertCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")

                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@CategoryID", DbType.Int32, 4, "CategoryID")

                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@ParentCategoryID", DbType.Int32, 4, "ParentCategoryID")

                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@Folder", DbType.StringFixedLength, 255, "Folder")

                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@Options", DbType.Int64, 8, "Options")

                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                End If

                If .UpdateCommand Is Nothing Then
                    ' ID is the last ? here, so its parameter must be added last, after the four
                    ' SET columns.
                    .UpdateCommand = New SQLiteCommand("Update ParentCategories SET CategoryID = ?, ParentCategoryID = ?, Folder = ?, Options = ? WHERE ID = ?", ConPP)

                    _Parameter = .UpdateCommand.Parameters.Add("@CategoryID", DbType.Int32, 4, "CategoryID")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@ParentCategoryID", DbType.Int32, 4, "ParentCategoryID")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@Folder", DbType.StringFixedLength, 255, "Folder")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@Options", DbType.Int64, 8, "Options")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                    _Parameter.Direction = ParameterDirection.Input
                    ' Original makes the WHERE use the ID the row had when loaded or last
                    ' accepted; if a row's ID was edited from 5 to 7, record 5 gets the new column
                    ' values, and because ID is not in the SET list it stays 5 in the database.
                    _Parameter.SourceVersion = DataRowVersion.Original
                End If

                If .DeleteCommand Is Nothing Then
                    .DeleteCommand = New SQLiteCommand("Delete FROM ParentCategories WHERE ID = ?", ConPP)

                    _Parameter = .DeleteCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                End If

                ' The connection is opened only when closed, and blnClosed remembers this so the
                ' Finally closes only a connection this call opened, leaving a caller's open
                ' connection open.
                If ConPP.State = ConnectionState.Closed Then
                    ConPP.Open()
                    blnClosed = True
                End If

                ' Without a transaction from the caller this call creates one and owns it;
                ' blnTrans marks ownership for commit, rollback and disposal.
                If dTrans Is Nothing Then
                    dTrans = ConPP.BeginTransaction()
                    blnTrans = True
                End If
                ' All three cached commands are assigned the current transaction on every call,
                ' since they still hold the one from the previous call.
                .InsertCommand.Transaction = dTrans
                .UpdateCommand.Transaction = dTrans
                .DeleteCommand.Transaction = dTrans
                ' With no rows given the whole table is written; otherwise only the listed rows
                ' are, and other pending rows in the table stay pending.
                If rows Is Nothing Then
                    .Update(ParentCategories)
                Else
                    .Update(rows)
                End If
                ' Only an own transaction is committed here; a caller's transaction is left open
                ' so the caller decides when to commit it.
                If blnTrans Then dTrans.Commit()

            End With

            ' AcceptChanges also governs the Catch below: when False, the in-memory row states are
            ' neither accepted nor rejected, and the caller handles them.
            If AcceptChanges Then
                If rows Is Nothing Then
                    ParentCategories.AcceptChanges()
                Else
                    For Each row As dsPP.ParentCategoriesRow In rows
                        ' Rows that were deleted or are no longer in a table are skipped, so only
                        ' rows still present are accepted.
                        If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then
                            row.AcceptChanges()
                        End If
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            ' On failure the in-memory changes are discarded, returning the rows to their last
            ' accepted values, so memory does not show data the database lacks.
            If AcceptChanges Then
                If rows Is Nothing Then
                    ParentCategories.RejectChanges()
                Else
                    For Each row As dsPP.ParentCategoriesRow In rows
                        If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then
                            row.RejectChanges()
                        End If
                    Next
                End If
            End If
            ' Only an own transaction is rolled back; with a caller's transaction the caller must
            ' roll back after catching the exception.
            If blnTrans Then dTrans.Rollback()
            ' The original exception is kept as the inner exception, and the message names the
            ' failing method.
            Throw New ApplicationException("dsPP.UpdateDTParentCat Error!", ex)

        Finally
            _Parameter = Nothing
            If blnClosed Then
                ConPP.Close()
            End If
            ' An own transaction is disposed, and the ByRef argument is set back to Nothing so a
            ' caller holding it does not reuse a finished transaction.
            If blnTrans Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try
    End Function

#End Region

#Region "Pictures"
    ''' <summary>
    ''' Single-row form: it wraps the row in a one-element array and delegates, so only that row is
    ''' written.
    ''' </summary>
    Public Function UpdateDTPictures(ByRef row As dsPP.PicturesRow, Optional ByRef dTrans As SQLiteTransaction = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        Return UpdateDTPictures(dTrans, New PicturesRow() {row}, AcceptChanges)

    End Function

    ''' <summary>
    ''' Saves the whole Pictures table or only the given rows, following the same steps and
    ''' transaction rules as UpdateDTParentCat; it returns True on success, False when
    ''' _blnDontUpdate skips the save, and throws on failure.
    ''' </summary>
    Public Function UpdateDTPictures(Optional ByRef dTrans As SQLiteTransaction = Nothing, Optional ByRef rows() As dsPP.PicturesRow = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        If _blnDontUpdate Then Exit Function
        Dim blnClosed As Boolean, blnTrans As Boolean

        gStatus = "dsPP.UpdateDTPictures Start"
        Dim _Parameter As SQLiteParameter
        Try
            With _daPics
                If .InsertCommand Is Nothing Then
                    .InsertCommand = New SQLiteCommand("INSERT INTO Pictures (ID, File, Comment, Description, Name, DateLastChange, DateCreated, Width, Height, Size, Flags) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)", ConPP)
                    ' Unlike ParentCategories, the Pictures key is bound as a 64-bit integer, here
                    ' and in the update and delete commands.
                    _Parameter = .InsertCommand.Parameters.Add("@ID", DbType.Int64, 8, "ID")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@File", DbType.StringFixedLength, 255, "File")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@Comment", DbType.StringFixedLength, 1023, "Comment")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@Description", DbType.StringFixedLength, 1023, "Description")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@Name", DbType.StringFixedLength, 50, "Name")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@DateLastChange", DbType.DateTime, 8, "DateLastChange")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@DateCreated", DbType.DateTime, 8, "DateCreated")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@Width", DbType.Int32, 4, "Width")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@Height", DbType.Int32, 4, "Height")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@Size", DbType.Int64, 8, "Size")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .InsertCommand.Parameters.Add("@Flags", DbType.Int64, 8, "Flags")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                End If

                If .UpdateCommand Is Nothing Then
                    ' The ten SET columns come first and ID last, matching the order in which the
                    ' parameters below are added.
                    .UpdateCommand = New SQLiteCommand("UPDATE Pictures SET File = ?, Comment = ?, Description = ?, Name = ?, DateLastChange = ?, DateCreated = ?, Width = ?, Height = ?, Size = ?,Flags = ? WHERE ID = ?", ConPP)

                    _Parameter = .UpdateCommand.Parameters.Add("@File", DbType.StringFixedLength, 255, "File")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@Comment", DbType.StringFixedLength, 1023, "Comment")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@Description", DbType.StringFixedLength, 1023, "Description")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@Name", DbType.StringFixedLength, 50, "Name")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@DateLastChange", DbType.DateTime, 8, "DateLastChange")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@DateCreated", DbType.DateTime, 8, "DateCreated")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@Width", DbType.Int64, 8, "Width")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter.IsNullable = True
                    _Parameter = .UpdateCommand.Parameters.Add("@Height", DbType.Int64, 8, "Height")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter.IsNullable = True
                    _Parameter = .UpdateCommand.Parameters.Add("@Size", DbType.Int64, 8, "Size")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter.IsNullable = True
                    _Parameter = .UpdateCommand.Parameters.Add("@Flags", DbType.Int64, 8, "Flags")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                    _Parameter = .UpdateCommand.Parameters.Add("@ID", DbType.Int64, 8, "ID")
                    _Parameter.Direction = ParameterDirection.Input
                    ' The WHERE uses the row's original ID, so a record is found even if ID was
                    ' edited in memory.
                    _Parameter.SourceVersion = DataRowVersion.Original
                End If

                If .DeleteCommand Is Nothing Then
                    .DeleteCommand = New SQLiteCommand("DELETE FROM Pictures WHERE ID = ?", ConPP)

                    _Parameter = .DeleteCommand.Parameters.Add("@ID", DbType.Int64, 8, "ID")
                    _Parameter.Direction = ParameterDirection.Input
                    _Parameter.SourceVersion = DataRowVersion.Current
                End If

                ' gStatus is set before each step, so after a failure it shows how far the method
                ' got.
                gStatus = "dsPP.UpdateDTPictures Open Connection"
                If ConPP.State = ConnectionState.Closed Then
                    ConPP.Open()
                    blnClosed = True
                End If
                gStatus = "dsPP.UpdateDTPictures Open Create Trans"
                If dTrans Is Nothing Then
                    dTrans = ConPP.BeginTransaction()
                    blnTrans = True
                    gStatus = "dsPP.UpdateDTPictures Open Trans Created"
                End If
                .InsertCommand.Transaction = dTrans
                .UpdateCommand.Transaction = dTrans
                .DeleteCommand.Transaction = dTrans

                gStatus = "dsPP.UpdateDTPictures Open Update"
                If rows Is Nothing Then
                    ' Passing the table lets the adapter run insert, update or delete for each row
                    ' according to its row state.
                    .Update(Pictures)
                Else
                    .Update(rows)
                End If
                If blnTrans Then
                    gStatus = "dsPP.UpdateDTPictures commit Transaction"
                    ' The commit happens only for a transaction this call created.
                    dTrans.Commit()
                End If
            End With

            If AcceptChanges Then
                gStatus = "dsPP.UpdateDTPictures Accept Changes"
                If rows Is Nothing Then
                    Pictures.AcceptChanges()
                Else
                    For Each row As dsPP.PicturesRow In rows
                        If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then
                            row.AcceptChanges()
                        End If
                    Next
                End If
            End If
            ' The result is set through the function name; it takes effect only if nothing throws
            ' before the function ends.
            UpdateDTPictures = True
        Catch ex As Exception
            If AcceptChanges Then
                If rows Is Nothing Then
                    Pictures.RejectChanges()
                Else
                    For Each row As dsPP.PicturesRow In rows
                        If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then
                            row.RejectChanges()
                        End If
                    Next
                End If
            End If
            If blnTrans Then dTrans.Rollback()
            Throw New ApplicationException("dsPP.UpdateDTPictures Error!", ex)

        Finally
            _Parameter = Nothing
            If blnClosed Then
                ConPP.Close()
            End If
            If blnTrans Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try
        ' Reached only after success, since the Catch always throws.
        gStatus = "dsPP.UpdateDTPictures Finished"
    End Function

#End Region

#Region "Thumbs"
    ''' <summary>
    ''' Saves Thumbs rows one caller at a time, with the same transaction and accept/reject rules as
    ''' the other methods. When the whole table is saved, an SQLite error can be retried
    ''' interactively. The result is True only when the adapter reported at least one affected row
    ''' or the error code was Misuse, so a save with no pending changes returns False.
    ''' </summary>
    Public Function UpdateDTThumbs(Optional ByRef dTrans As SQLiteTransaction = Nothing, Optional ByRef Rows As ThumbsRow() = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        ' The Static semaphore is created once per dsPP instance and starts with one free slot, so
        ' only one caller at a time runs the body; the maximum only limits how far Release may
        ' raise the count.
        Static semThumbs As New Threading.Semaphore(1, gmaxThreadCount + 2)
        Try
            ' The wait is inside the outer Try, so the Finally releases the slot on every exit,
            ' including the early one for _blnDontUpdate.
            semThumbs.WaitOne()
            If _blnDontUpdate Then Exit Function
            Dim blnClosed As Boolean, blnTrans As Boolean

            gStatus = "dsPP.UpdateDTThumbs Start"
            Dim _Parameter As SQLiteParameter
            Try
                'InsertCommand
                With _daThumbs
                    If .InsertCommand Is Nothing Then
                        .InsertCommand = New SQLiteCommand("INSERT INTO Thumbs(ID, PictureID, Size, Thumb) VALUES (?, ?, ?, ?)", ConPP)
                        _Parameter = .InsertCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")

                        _Parameter.Direction = ParameterDirection.Input
                        _Parameter.SourceVersion = DataRowVersion.Current
                        _Parameter = .InsertCommand.Parameters.Add("@PictureID", DbType.Int32, 4, "PictureID")
                        _Parameter.Direction = ParameterDirection.Input
                        _Parameter.SourceVersion = DataRowVersion.Current
                        _Parameter = .InsertCommand.Parameters.Add("@Size", DbType.Int32, 4, "Size")

                        _Parameter.Direction = ParameterDirection.Input
                        _Parameter.SourceVersion = DataRowVersion.Current
                        ' The thumbnail is passed as a plain object with no size, so the column
                        ' value goes to the database as it is.
                        _Parameter = .InsertCommand.Parameters.Add("@Thumb", DbType.Object, 0, "Thumb")

                        _Parameter.Direction = ParameterDirection.Input
                        _Parameter.SourceVersion = DataRowVersion.Current
                    End If

                    If .UpdateCommand Is Nothing Then
                        .UpdateCommand = New SQLiteCommand("Update Thumbs Set PictureID = ?, Size = ?, Thumb = ? WHERE ID = ?", ConPP)

                        _Parameter = .UpdateCommand.Parameters.Add("@PictureID", DbType.Int32, 4, "PictureID")
                        _Parameter.Direction = ParameterDirection.Input
                        _Parameter.SourceVersion = DataRowVersion.Current
                        _Parameter = .UpdateCommand.Parameters.Add("@Size", DbType.Int32, 4, "Size")
                        _Parameter.Direction = ParameterDirection.Input
                        _Parameter.SourceVersion = DataRowVersion.Current
                        _Parameter = .UpdateCommand.Parameters.Add("@Thumb", DbType.Object, 0, "Thumb")
                        _Parameter.Direction = ParameterDirection.Input
                        _Parameter.SourceVersion = DataRowVersion.Current
                        _Parameter = .UpdateCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                        _Parameter.Direction = ParameterDirection.Input
                        _Parameter.SourceVersion = DataRowVersion.Original
                    End If

                    If .DeleteCommand Is Nothing Then
                        .DeleteCommand = New SQLiteCommand("Delete FROM Thumbs WHERE ID = ?", ConPP)

                        _Parameter = .DeleteCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                        _Parameter.Direction = ParameterDirection.Input
                        ' Deleted rows hold only their original values, so the delete reads ID
                        ' from the Original version.
                        _Parameter.SourceVersion = DataRowVersion.Original
                    End If

                    If ConPP.State = ConnectionState.Closed Then
                        ConPP.Open()
                        blnClosed = True
                    End If

                    If dTrans Is Nothing Then
                        dTrans = ConPP.BeginTransaction()
                        blnTrans = True
                    End If
                    .InsertCommand.Transaction = dTrans
                    .DeleteCommand.Transaction = dTrans
                    .UpdateCommand.Transaction = dTrans
                    ' The whole-table path retries inside the same transaction, letting the user
                    ' repeat a failed write without losing the pending rows.
                    If Rows Is Nothing Then
                        Do
                            Try
                                ' The adapter's return counts affected rows, so the result stays
                                ' False when nothing was pending.
                                If .Update(Thumbs) > 0 Then UpdateDTThumbs = True
                                Exit Do
                            Catch ex As SQLiteException
                                Try
                                    ' A failure while logging is swallowed so that it cannot
                                    ' replace the SQLite error being handled.
                                    gLog.WriteException(ex, Diagnostics.TraceEventType.Error, MakeErrText(ex, "dsPP.UpdateDTThumbs", False))
                                Catch
                                End Try

                                ' An error with code Misuse ends the loop as a success, without
                                ' asking the user.
                                If ex.ErrorCode = SQLiteErrorCode.Misuse Then
                                    UpdateDTThumbs = True
                                    Exit Do
                                End If

                                ' Abort rethrows to the outer Catch, which rolls back and wraps
                                ' the error; Retry repeats the Update; Ignore leaves the loop and
                                ' continues to the commit and accept steps.
                                Select Case MessageBox.Show(ex.Message, "Error", MessageBoxButtons.AbortRetryIgnore)
                                    Case DialogResult.Abort
                                        Throw ex
                                    Case DialogResult.Retry
                                        'Dieses macht nichts
                                    Case Else
                                        Exit Do
                                End Select

                            End Try
                        Loop
                    Else
                        ' Given rows are written once with no retry prompt, so any error goes
                        ' straight to the outer Catch.
                        If .Update(Rows) > 0 Then UpdateDTThumbs = True
                    End If
                    ' Only a transaction created by this call is committed; a caller's transaction
                    ' stays open.
                    If blnTrans Then dTrans.Commit()
                End With

                ' After an Ignore the table is still accepted here, so rows the failed write
                ' skipped are marked unchanged in memory.
                If AcceptChanges Then
                    If Rows Is Nothing Then
                        Thumbs.AcceptChanges()
                    Else
                        For Each row As dsPP.ThumbsRow In Rows
                            If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then
                                row.AcceptChanges()
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
                If AcceptChanges Then
                    If Rows Is Nothing Then
                        Thumbs.RejectChanges()
                    Else
                        For Each row As dsPP.ThumbsRow In Rows
                            If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then
                                row.RejectChanges()
                            End If
                        Next
                    End If
                End If
                ' A caller's transaction is not rolled back here and must be rolled back by the
                ' caller.
                If blnTrans Then dTrans.Rollback()
                ' This discards pending changes in the whole Thumbs table only when no Rows
                ' were passed and AcceptChanges is True.
                If AcceptChanges AndAlso Rows Is Nothing Then Thumbs.RejectChanges()
                Throw New ApplicationException("dsPP.UpdateDTThumbs Error!", ex)

            Finally
                _Parameter = Nothing
                If blnClosed Then
                    ConPP.Close()
                End If
                If blnTrans Then
                    dTrans.Dispose()
                    dTrans = Nothing
                End If
            End Try
        Finally
            ' The slot is released on every path, so the next waiting caller can proceed even
            ' after an exception.
            semThumbs.Release()
        End Try

    End Function

#End Region



End Class
