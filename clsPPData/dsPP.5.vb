' Deletes pictures, picture-category links and whole category branches from the dsPP dataset and
' writes those changes to the SQLite database through the data adapters. Each public method opens
' the shared ConPP connection only if it is closed, and begins a transaction only if the caller
' passed none; only the call that opened or began one closes, commits, rolls back or disposes it.
' DeleteParentCat walks child category links recursively and calls DeletePicture for each picture
' link, with blnDontUpdate set so that the per-picture writes are skipped and every table is
' written once at the end. UpdateAll and UpdateDTCat push pending dataset changes to the database,
' and UpdateDTCat builds its Categories commands the first time it runs.
Imports System.Collections.ObjectModel
Imports System.Data.SQLite
Imports LibBrabeTro

Partial Public Class dsPP
    Inherits Global.System.Data.DataSet

#Region "Datenaktualisierung"
    ''' <summary>
    ''' When CatOPicsRow is given, only that link is always deleted; the picture itself goes only if
    ''' that link is its last one. DTrans is ByRef, so a transaction created here is committed,
    ''' disposed and set back to Nothing before return, while a caller's transaction stays open for
    ''' the caller. With fillTable set, FilldsPPTBYPictureID runs for the picture ID before any
    ''' counts are taken.
    ''' </summary>
    Public Sub DeletePicture(ByVal PictureRow As dsPP.PicturesRow, Optional ByVal CatOPicsRow As dsPP.CategoriesOfPicturesRow = Nothing, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByVal fillTable As Boolean = True)
        Dim NeedsClosed As Boolean
        Dim NeedsTrCommited As Boolean
        Dim blnDrawn As Boolean
        Dim commandString As String
        Dim ThumbRowsToDelete(-1) As dsPP.ThumbsRow
        Dim intCatOPicNum As Integer
        Try
            ' NeedsClosed records that this call opened the connection, so Finally closes only a
            ' connection it opened itself.
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                NeedsClosed = True
            End If
            Try
                If DTrans Is Nothing Then
                    DTrans = ConPP.BeginTransaction
                    NeedsTrCommited = True
                End If
                If fillTable Then FilldsPPTBYPictureID(PictureRow.ID, False, DTrans)

                If Not CatOPicsRow Is Nothing Then
                    ' Example: a count of 1 whose single link is CatOPicsRow deletes the picture
                    ' along with the link and sets blnDrawn; a count of 2 deletes only the link
                    ' and leaves blnDrawn False.
                    intCatOPicNum = PictureRow.GetExistingCatOPicsRowsCount
                    Debug.Print(intCatOPicNum)

                    'Delete the picture if no other category than the one to delete is assigned to it
                    If intCatOPicNum = 0 OrElse (intCatOPicNum = 1 AndAlso PictureRow.GetCategoriesOfPicturesRows()(0) Is CatOPicsRow) Then
                        ' An upper bound of -1 means the picture has no Thumbs rows in the
                        ' dataset, so its thumbnails are removed directly by SQL inside the same
                        ' transaction.
                        If PictureRow.GetThumbsRows.GetUpperBound(0) = -1 Then
                            'Delete Thumbs
                            commandString = "DELETE FROM Thumbs WHERE PictureID = " & PictureRow.ID

                            ExecuteCommand(commandString, DTrans)
                        End If
                        PictureRow.Delete()
                        blnDrawn = True

                    End If
                    ' The link row is marked deleted whether or not the picture was kept.
                    CatOPicsRow.Delete()
                    Debug.Print(PictureRow.RowState.ToString)
                Else
                    If PictureRow.GetThumbsRows.GetUpperBound(0) = -1 Then
                        'Delete Thumbs
                        commandString = "DELETE FROM Thumbs WHERE PictureID = " & PictureRow.ID

                        ExecuteCommand(commandString, DTrans)
                    End If
                    PictureRow.Delete()
                    blnDrawn = True
                End If
                ' When blnDontUpdate is set, as DeleteParentCat does, nothing is written here and
                ' the deletions stay pending in the dataset for the caller's batch write. Child
                ' tables are written first and the Pictures row last; only UpdateDTPictures gets
                ' an explicit row, the others write their whole table.
                If Not blnDontUpdate Then
                    If blnDrawn Then
                        UpdateDTThumbs(DTrans, Nothing, True)
                        UpdateDTCatOPics(DTrans, Nothing, True)
                        UpdateDTFavorites(DTrans, Nothing, True)
                        UpdateDTPictures(DTrans, {PictureRow}, True)
                    Else
                        ' Only the link was deleted, so only CategoriesOfPictures needs writing.
                        UpdateDTCatOPics(DTrans, Nothing, True)
                    End If
                End If
                If NeedsTrCommited Then DTrans.Commit()
            Catch ex As Exception
                ' With its own transaction the error is rolled back and reported through
                ' HandleError; with a caller's transaction it is rethrown so the caller can roll
                ' back.
                If NeedsTrCommited Then DTrans.Rollback()
                If Not NeedsTrCommited Then Throw
                clsErrorHandling.HandleError(ex, "dsPP.DeletePicture")
            Finally
                If NeedsTrCommited Then
                    DTrans.Dispose()
                    DTrans = Nothing
                End If
            End Try
        Catch ex As Exception
            ' Rethrows errors that the inner block passed on for a caller's transaction; other
            ' failures, such as opening the connection, are reported here.
            If Not NeedsTrCommited AndAlso DTrans IsNot Nothing Then Throw
            clsErrorHandling.HandleError(ex, "dsPP.DeletePicture")
        Finally
            If NeedsClosed Then ConPP.Close()
        End Try
    End Sub
    Public Sub DeleteCatOPics(ByVal CatOPicsRow As dsPP.CategoriesOfPicturesRow, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing)
        ' A Nothing row makes this a no-op; otherwise the link is marked deleted and only that row
        ' is written and accepted.
        If CatOPicsRow Is Nothing Then Exit Sub
        CatOPicsRow.Delete()
        'Update DB
        UpdateDTCatOPics(DTrans, {CatOPicsRow}, True)
    End Sub
    ''' <summary>
    ''' StartRow and the visited-link collection are Static, so recursive calls with internalRecurse
    ''' True share the values set by the top-level call. Each nested call is passed a literal False
    ''' for LastIsNotOnlyOneParent, so it starts with its own False flag.
    ''' </summary>
    Public Sub DeleteParentCat(ByVal ParentCategoriesRow As dsPP.ParentCategoriesRow, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByVal internalRecurse As Boolean = False, Optional ByRef LastIsNotOnlyOneParent As Boolean = False)
        Static StartRow As ParentCategoriesRow
        Static blnDeleteAbleParentCatsCollection As Collection(Of dsPP.ParentCategoriesRow)
        Dim NeedsClosed As Boolean
        Dim NeedsTrCommited As Boolean
        Dim blnDrawn As Boolean
        ' StartRow is set only on a top-level call while it is empty; Finally clears it when the
        ' top-level call exits, so the next deletion starts fresh.
        If StartRow Is Nothing And Not internalRecurse Then
            StartRow = ParentCategoriesRow
        End If
        ClsGlobal.gStatus = "clsDBPP.DeleteParentCat Start deleting ParentCat ParentCat: " & ParentCategoriesRow.CategoriesRowByParentCatParentCat_Cat.Name & " Cat: " & ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.Name
        ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("Deleting", "Lösche ", "general") & ParentCategoriesRow.CategoriesRowByParentCatParentCat_Cat.Name)
        If Not internalRecurse Then
            'It's the first run through
            LastIsNotOnlyOneParent = False
        End If

        Try
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                NeedsClosed = True
            End If
            ' Setting the flag makes the nested DeletePicture calls skip their own writes, so
            ' nothing reaches the database before the final batch.
            blnDontUpdate = True
            Try
                If DTrans Is Nothing Then
                    DTrans = ConPP.BeginTransaction
                    NeedsTrCommited = True
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCat Trasaction created"
                End If
                ' Only the top-level call runs the two FilldsPPT loads; nested calls work on the
                ' rows already in the dataset.
                If Not internalRecurse Then
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCat FilldsPPT"
                    FilldsPPT(ParentCategoriesRow.CategoriesRowByParentCatCat_Cat, DTrans, False, False, False)
                    FilldsPPT(ParentCategoriesRow.CategoryID, ParentCategoriesRow, DTrans, True, False, False, False, False)

                End If
                ' When the category has only one parent relative to StartRow, every picture link
                ' of the category goes through DeletePicture on the shared transaction. The
                ' progress bar maximum is the link count, and the value is capped at that maximum.
                ' Once a check fails, LastIsNotOnlyOneParent stays True and later checks in this
                ' call are skipped.
                If Not LastIsNotOnlyOneParent AndAlso isOnlyOneParent(ParentCategoriesRow, StartRow, False) Then
                    ClsGlobal.gStatusProgressbar.Maximum = ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows.Length
                    ClsGlobal.gStatusProgressbar.Value = 0
                    ClsGlobal.gStatusProgressbar.Visible = True
                    'Only one parent -> start to delete
                    For Each CatOPicsRow As dsPP.CategoriesOfPicturesRow In ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows
                        ClsGlobal.gStatus = "clsDBPP.DeleteParentCatDeleting Picture " & CatOPicsRow.PicturesRow.Name
                        DeletePicture(CatOPicsRow.PicturesRow, CatOPicsRow, DTrans, True)
                        If ClsGlobal.gStatusProgressbar.Maximum > ClsGlobal.gStatusProgressbar.Value Then
                            ClsGlobal.gStatusProgressbar.Value += 1
                        End If
                    Next
                Else
                    LastIsNotOnlyOneParent = True
                End If
                If Not internalRecurse Then
                    ' A new collection is made only at the top level; every link visited is added
                    ' to it, so a link already handled is never recursed into again and cycles
                    ' stop.
                    blnDeleteAbleParentCatsCollection = New Collection(Of dsPP.ParentCategoriesRow)
                End If
                blnDeleteAbleParentCatsCollection.Add(ParentCategoriesRow)
                ' Example: for link A→B, where B has a child link B→C, the loop finds B→C. Its
                ' parent category B lists A→B among its parent links, and B→C is not yet
                ' collected, so the method recurses on B→C. Self-links, where the category is its
                ' own parent, are skipped.
                For Each CatParentCatsRow As dsPP.ParentCategoriesRow In ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatParentCat_Cat
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCatStart DeleteParentCat " & CatParentCatsRow.CategoriesRowByParentCatParentCat_Cat.Name
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCatStart DeleteCat " & CatParentCatsRow.CategoriesRowByParentCatCat_Cat.Name
                    'We need to delete all Parent Cats, else there are references to these Cats in Parent Categories table.
                    If CatParentCatsRow IsNot ParentCategoriesRow AndAlso CatParentCatsRow.CategoryID <> CatParentCatsRow.ParentCategoryID _
                                            AndAlso Array.IndexOf(CatParentCatsRow.CategoriesRowByParentCatParentCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat, ParentCategoriesRow) <> -1 _
                                            AndAlso Not blnDeleteAbleParentCatsCollection.Contains(CatParentCatsRow) Then
                        'Same KeyParent -> Recurse!
                        ClsGlobal.gStatus = "clsDBPP.DeleteParentCat Recurse ParentCat: " & CatParentCatsRow.ID
                        DeleteParentCat(CatParentCatsRow, DTrans, True, False)

                    End If
                Next

                ' Checked again after the recursion: if the category still has only one parent,
                ' both the category row and this link row are deleted; otherwise the category is
                ' kept.
                If Not LastIsNotOnlyOneParent AndAlso isOnlyOneParent(ParentCategoriesRow, StartRow, False) Then
                    'Same KeyParent, no Childs -> Delete it!
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCatDeleting CategoriesRow " & ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.Name
                    ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.Delete()
                    ParentCategoriesRow.Delete()
                    blnDrawn = True

                Else
                    LastIsNotOnlyOneParent = True
                    blnDrawn = False
                End If
                ' When the category was kept and NumParents reports 2 for it, the tree's
                ' parent-category images are reset for this link.
                If blnDrawn = False AndAlso NumParents(ParentCategoriesRow.CategoriesRowByParentCatCat_Cat, Nothing) = 2 Then
                    _DataTree.SetImagesOfParentCat(ParentCategoriesRow, True)
                End If

                If Not internalRecurse Then
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCat Delete ParentCat"
                    ' The top-level link row is removed even when its category is kept.
                    ParentCategoriesRow.Delete()
                End If
                If Not internalRecurse Then
                    'Reset Start criteria for recursion
                    StartRow = Nothing
                    ' The flag is cleared before the batch writes so that they are not skipped.
                    ' Tables are written with the link table first and Categories last, all with
                    ' AcceptChanges False, and the six tables are accepted together only after the
                    ' commit.
                    blnDontUpdate = False
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCat UpdateDTParentCat"
                    UpdateDTParentCat(DTrans, Nothing, False)
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCat UpdateDTCatOPics"
                    UpdateDTCatOPics(DTrans, Nothing, False)
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCat UpdateDTThumbs"
                    UpdateDTThumbs(DTrans, Nothing, False)
                    UpdateDTFavorites(DTrans, Nothing, False)
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCat UpdateDTPictures"
                    UpdateDTPictures(DTrans, Nothing, False)
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCat UpdateDTCat"
                    UpdateDTCat(DTrans, Nothing, False)
                    If NeedsTrCommited Then
                        ClsGlobal.gStatus = "clsDBPP.DeleteParentCat Dtrans.commit"
                        DTrans.Commit()
                    End If

                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCat AcceptChanges"
                    Me.Pictures.AcceptChanges()
                    Me.Categories.AcceptChanges()
                    Me.ParentCategories.AcceptChanges()
                    Me.CategoriesOfPictures.AcceptChanges()
                    Me.Thumbs.AcceptChanges()
                    Me.Favorites.AcceptChanges()
                End If
            Catch ex As Exception
                ' On any failure all six tables drop their pending changes, so the dataset matches
                ' the database again, and the transaction is rolled back if this call owns it. The
                ' error is rethrown: nested calls pass it up to their parent, and the top-level
                ' call reports it through HandleError.
                ClsGlobal.gStatus = "clsDBPP.DeleteParentCat RejectChanges"
                Me.Pictures.RejectChanges()
                Me.Categories.RejectChanges()
                Me.ParentCategories.RejectChanges()
                Me.CategoriesOfPictures.RejectChanges()
                Me.Thumbs.RejectChanges()
                Me.Favorites.RejectChanges()

                If NeedsTrCommited Then DTrans.Rollback()
                Me.RejectChanges()
                Throw ex
            Finally
                If NeedsTrCommited Then
                    ClsGlobal.gStatus = "clsDBPP.DeleteParentCat Dtrans.Dispose"
                    DTrans.Dispose()
                    DTrans = Nothing
                End If
                blnDontUpdate = False

            End Try
            ClsGlobal.gStatusProgressbar.Visible = False
        Catch ex As Exception
            If internalRecurse Then Throw
            clsErrorHandling.HandleError(ex, "dsPP.DeleteParentCat")
        Finally
            If NeedsClosed Then
                ClsGlobal.gStatus = "clsDBPP.DeleteParentCat Conpp.Close"
                ConPP.Close()
            End If
            If Not internalRecurse Then StartRow = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once when updates are suppressed or the dataset has no pending changes. Tables
    ''' are written in a fixed order with AcceptChanges False on each; the dataset is accepted or
    ''' rejected as a whole only when this call owns the transaction, so with a caller's transaction
    ''' the changes stay pending for the caller.
    ''' </summary>
    Public Sub UpdateAll(Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing)
        If blnDontUpdate Then Exit Sub
        If Not HasChanges() Then Exit Sub
        Dim NeedsTrCommited As Boolean
        Dim NeedsClosed As Boolean

        If ConPP.State = ConnectionState.Closed Then
            ConPP.Open()
            NeedsClosed = True
        End If
        Try
            If DTrans Is Nothing Then
                DTrans = ConPP.BeginTransaction
                NeedsTrCommited = True

            End If
            Try
                UpdateDTParentCat(DTrans, Nothing, False)
                UpdateDTCatOPics(DTrans, Nothing, False)
                UpdateDTThumbs(DTrans, Nothing, False)
                UpdateDTPictures(DTrans, Nothing, False)
                UpdateDTCat(DTrans, Nothing, False)

                UpdateDTFavorites(DTrans, Nothing, False)

                UpdateDTFavFolder(DTrans, Nothing, False)

                '' CommitAll der Aenderungen
                If NeedsTrCommited Then
                    DTrans.Commit()
                    AcceptChanges()
                End If
            Catch ex As Exception
                If NeedsTrCommited Then
                    DTrans.Rollback()
                    RejectChanges()
                End If
                ' The outer Catch wraps this again, so an update error reaches the caller as an
                ' ApplicationException nested twice.
                Throw New ApplicationException("clsDBPP.UpdateAll Error", ex)
            End Try
        Catch ex As Exception
            Throw New ApplicationException("clsDBPP.UpdateAll Error", ex)
        Finally
            If NeedsClosed Then ConPP.Close()

            If NeedsTrCommited Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
        End Try
    End Sub
    Public Function UpdateDTCat(ByRef Row As dsPP.CategoriesRow, Optional ByVal AcceptChanges As Boolean = True, Optional ByRef dTrans As System.Data.SQLite.SQLiteTransaction = Nothing) As Boolean
        ' Wraps the single row in a one-element array and forwards it to the batch overload.
        Return UpdateDTCat(dTrans, {Row}, AcceptChanges)

    End Function
    ''' <summary>
    ''' Returns False without touching the database when _blnDontUpdate is set. The commands are
    ''' built once and kept on _daCat. Their parameters bind to "?" placeholders by position, so
    ''' insert adds ID then Name, and update adds Name then ID to match its SET and WHERE order.
    ''' </summary>
    Public Function UpdateDTCat(Optional ByRef dTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByRef Rows() As dsPP.CategoriesRow = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        Dim NeedsTrCommited As Boolean
        Dim NeedsClosed As Boolean
        Dim result As Boolean
        If _blnDontUpdate Then Exit Function
        ClsGlobal.gStatus = "dsPP.UpdateDTCat Start"

        Dim NameParam As System.Data.SQLite.SQLiteParameter
        Dim IDParam As System.Data.SQLite.SQLiteParameter
        Try
            'Apply the changes to the DB file

            If _daCat.InsertCommand Is Nothing Then
                _daCat.InsertCommand = New SQLiteCommand("INSERT INTO Categories(ID, [Name]) VALUES (?, ?)", ConPP)
                IDParam = _daCat.InsertCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                IDParam.Direction = ParameterDirection.Input
                IDParam.SourceVersion = DataRowVersion.Current

                NameParam = New SQLiteParameter("@Name", System.Data.DbType.String, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "Name", System.Data.DataRowVersion.Current, Nothing)
                _daCat.InsertCommand.Parameters.Add(NameParam)
            End If
            If _daCat.UpdateCommand Is Nothing Then
                _daCat.UpdateCommand = New SQLiteCommand("Update Categories Set [Name] = ? WHERE ID = ?", ConPP)
                NameParam = New SQLiteParameter("@Name", System.Data.DbType.String, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "Name", System.Data.DataRowVersion.Current, Nothing)
                _daCat.UpdateCommand.Parameters.Add(NameParam)
                IDParam = _daCat.UpdateCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                IDParam.Direction = ParameterDirection.Input
                ' The WHERE clause takes the Original ID, so a row whose ID was edited still
                ' matches its stored record.
                IDParam.SourceVersion = DataRowVersion.Original
            End If
            If _daCat.DeleteCommand Is Nothing Then
                _daCat.DeleteCommand = New SQLiteCommand("Delete FROM Categories WHERE ID = ?", ConPP)
                IDParam = _daCat.DeleteCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                IDParam.Direction = ParameterDirection.Input
                IDParam.SourceVersion = DataRowVersion.Current
            End If
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                NeedsClosed = True
            End If
            If dTrans Is Nothing Then
                Debug.Print("Begin Transaction")
                dTrans = ConPP.BeginTransaction
                NeedsTrCommited = True
            End If
            ' Transactions are assigned on every call because the reused commands may meet a
            ' different transaction each time.
            _daCat.InsertCommand.Transaction = dTrans
            _daCat.DeleteCommand.Transaction = dTrans
            _daCat.UpdateCommand.Transaction = dTrans
            Debug.Print("Start DataAdapter Update from " & ConPP.FileName)
            ' With Rows as Nothing the whole Categories table is pushed; otherwise only the given
            ' rows are.
            If Rows Is Nothing Then
                _daCat.Update(Categories)
            Else
                _daCat.Update(Rows)
            End If
            If NeedsTrCommited Then
                Debug.Print("Commit Transaction")
                dTrans.Commit()
            End If
            If AcceptChanges Then
                If Rows Is Nothing Then
                    Categories.AcceptChanges()


                Else
                    For Each Row As dsPP.CategoriesRow In Rows
                        ' Rows in the Deleted or Detached state are skipped, so only rows still in
                        ' the table are accepted.
                        If Not Row.RowState = DataRowState.Deleted AndAlso _
                                   Not Row.RowState = DataRowState.Detached Then
                            Row.AcceptChanges()
                        End If

                    Next

                End If
            End If
            Debug.Print("End update DataAdapter ")
            result = True

        Catch ex As Exception
            ' With AcceptChanges set, the rows are rolled back in the same scope as they would
            ' have been accepted. The whole Categories table is then rejected anyway, after any
            ' rollback of an owned transaction, and the error is wrapped.
            If AcceptChanges Then
                If Rows Is Nothing Then
                    Categories.RejectChanges()


                Else
                    For Each Row As dsPP.CategoriesRow In Rows
                        If Not Row.RowState = DataRowState.Deleted AndAlso _
                                       Not Row.RowState = DataRowState.Detached Then
                            Row.RejectChanges()
                        End If

                    Next
                End If
            End If
            If NeedsTrCommited Then dTrans.Rollback()
            Categories.RejectChanges()
            Throw New ApplicationException("dsPP.UpdateDTCat Error!", ex)
        Finally
            IDParam = Nothing
            NameParam = Nothing
            If NeedsClosed Then ConPP.Close()
            If NeedsTrCommited Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try
        Return result
    End Function
#End Region
End Class
