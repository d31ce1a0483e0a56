' Handles thumbnail storage, the deletion of pictures, picture-category assignments and category
' subtrees in the typed dataset, and the writing of pending Categories and CategoriesOfPictures
' changes back to SQLite. AddThumb and GetThumbRow serialize on _Sem. The deleting and saving
' methods share ConPP and an optional caller transaction passed ByRef: they open the connection or
' begin a transaction only when none is there, and they close or dispose only what they opened.
' DeleteParentCat recurses down child links and calls DeletePicture for each assignment while
' blnDontUpdate is set, and its top-level call then saves the affected tables itself. UpdateAll
' and the UpdateDT methods push row changes through data adapters whose SQL commands are built on
' first use.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SQLite
Imports System.Threading
Imports System.Drawing
Imports LibBrabeTro

Partial Public Class dsPP
    Inherits System.Data.DataSet

    ''' <summary>
    ''' Root link of the top-level DeleteParentCat call. Recursive calls leave it untouched and hand
    ''' it to isOnlyOneParent, and the top-level call clears it again in its Finally.
    ''' </summary>
    Private _ParentCategoriesRow As ParentCategoriesRow
    ''' <summary>
    ''' Contains all Parentcat deleted durin a Parent Delete recursion
    ''' </summary>
    ''' <remarks></remarks>
    Private _ParentCategoriesRowsDeleted As System.Collections.ObjectModel.Collection(Of ParentCategoriesRow)


    ''' <summary>
    ''' Stores ArrImg as a thumbnail of PictureRow, keyed by the longer side of the decoded image,
    ''' and saves that one row through UpdateDTThumbs. Returns Nothing when the bytes do not decode
    ''' or when an error is reported through HandleError. _Sem is held for the whole call.
    ''' </summary>
    Public Function AddThumb(ByVal PictureRow As PicturesRow, ByVal ArrImg() As Byte, ByVal blnDontFill As Boolean, ByVal blnDontSearch As Boolean, ByVal blnThumbsFast As Boolean, Optional ByRef DTrans As SQLiteTransaction = Nothing) As ThumbsRow
        _Sem.WaitOne()
        AddThumb = Nothing

        Try
            Dim IMG As Image = clsGrafics.ImageFROMByte(ArrImg)
            If Not IMG Is Nothing Then
                Dim size As Integer
                ' Example: an 800x600 image gives size 800, 600x800 also gives 800, and a square
                ' 512x512 gives 512.
                If IMG.Width > IMG.Height Then
                    size = IMG.Width
                Else
                    size = IMG.Height
                End If
                ' Only the dimensions are needed, so the image is disposed before the row work;
                ' the stored bytes remain ArrImg itself.
                IMG.Dispose()
                Dim rows(0) As ThumbsRow

                ' Checked only after decoding, so undecodable bytes return Nothing before the row
                ' is looked at; an invalid row goes to HandleError and not to the caller.
                If PictureRow Is Nothing OrElse PictureRow.RowState = DataRowState.Deleted OrElse PictureRow.RowState = DataRowState.Detached Then
                    Throw New ApplicationException("AddThumb: Invalid Picturerow!")
                End If
                'Suchen, ob vorhanden
                If Not blnDontFill Then
                    ' Loads the picture's existing thumbs so the search below can see them; with
                    ' blnDontFill the search only finds thumbs already in the dataset, and a
                    ' missed one leads to a new row.
                    Me.FillThumbs(PictureRow.ID, Nothing)
                End If
                If Not blnDontSearch Then
                    For Each thumbrow As ThumbsRow In PictureRow.GetThumbsRows
                        ' A thumb of the same size is reused and its bytes are overwritten, so
                        ' this path adds no second row for a size it finds.
                        If thumbrow.AbsSize = size Then
                            AddThumb = thumbrow
                            AddThumb.Thumb = ArrImg
                            Exit For
                        End If
                    Next
                End If
                'Neuen Anlegen
                If AddThumb Is Nothing Then
                    ' Allows up to five attempts, and getNextMaxThumbID is asked again each time;
                    ' counter reaches 5 on the fifth failure, which is rethrown to the outer
                    ' Catch.
                    Dim counter As Integer = 0
                    Do
                        Try
                            AddThumb = Me.Thumbs.AddThumbsRow(getNextMaxThumbID(Nothing), PictureRow, size, ArrImg)
                            Exit Do
                        Catch ex As Exception
                            counter += 1
                            If counter >= 5 Then
                                Throw
                            Else
                                Continue Do
                            End If
                        End Try
                    Loop
                End If
                ' Set on reused and new rows alike, before the single-row save.
                AddThumb.ThumbsFast = blnThumbsFast
                rows(0) = AddThumb

                ' Writes only this row, handing on the caller's transaction when one was given.
                UpdateDTThumbs(DTrans, rows, True)
            End If
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "dsPP.AddThumb")
        Finally
            _Sem.Release()
        End Try

    End Function


    ''' <summary>
    ''' Decodes the first thumb of PictureRow whose AbsSize equals size. Returns Nothing when none
    ''' matches or when an error occurs, which is reported through HandleError. Unlike GetThumbRow,
    ''' it does not take _Sem.
    ''' </summary>
    Public Function GetThumb(ByVal PictureRow As PicturesRow, ByVal size As Integer) As Image
        clsGlobal.gStatus = "clsDBPP.GetThumb Start"
        Try
            Dim myrows As ThumbsRow()
            myrows = PictureRow.GetThumbsRowsAndFill
            For Each row As ThumbsRow In myrows
                If row.AbsSize = size Then
                    Return clsGrafics.ImageFROMByte(row.Thumb)
                End If
            Next
            Return Nothing
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "clsDBPP.GetThumb")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetThumb, but it returns the row itself under _Sem, and errors reach the
    ''' caller because there is no Catch.
    ''' </summary>
    Public Function GetThumbRow(ByVal PictureRow As PicturesRow, ByVal size As Integer) As ThumbsRow
        Try
            _Sem.WaitOne()
            Dim myrows As ThumbsRow()
            myrows = PictureRow.GetThumbsRowsAndFill
            For Each row As ThumbsRow In myrows
                If row.AbsSize = size Then
                    Return row
                End If
            Next
            Return Nothing
        Finally
            _Sem.Release()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a picture, or only one of its category assignments, and saves the change unless
    ''' blnDontUpdate is set. With CatOPicsRow, the picture also goes only when that row is its last
    ''' assignment; without it, the picture is deleted outright. A local transaction is rolled back
    ''' and the error reported, while an error under a caller's transaction is rethrown.
    ''' </summary>
    Public Sub DeletePicture(ByVal PictureRow As PicturesRow, Optional ByVal CatOPicsRow As CategoriesOfPicturesRow = Nothing, Optional ByRef DTrans As SQLiteTransaction = Nothing, Optional ByVal fillTable As Boolean = True)
        'Wenn CatOPicsRow angegeben, wird die Zuordnung gelöscht
        'Bei der letzten Zuordnung auch das Bild
        'Wenn CatOPicsRow nicht angegeben -> Nur das Bild löschen
        Dim i As Integer
        Dim myThumbsRow(-1) As ThumbsRow
        Dim strTmp As String
        Dim ConWasClosed As Boolean
        Dim LocalTrans As Boolean
        Dim fileDeleted As Boolean

        Try
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                ConWasClosed = True
            End If
            Try
                If DTrans Is Nothing Then
                    DTrans = ConPP.BeginTransaction()
                    LocalTrans = True
                End If
                'Thumbstable filled?
                If fillTable Then
                    ' Loads this picture's rows into the dataset, so the assignment count and
                    ' thumb rows below reflect the database.
                    FilldsPPTBYPictureID(PictureRow.ID, False, DTrans)
                End If

                If Not CatOPicsRow Is Nothing Then
                    'Zuordnung löschen
                    i = PictureRow.GetExistingCatOPicsRowsCount
                    ' Example: with two assignments only CatOPicsRow is removed; with a count of
                    ' zero, or one assignment that is CatOPicsRow, the picture is deleted as well.
                    If i = 0 OrElse (i = 1 AndAlso PictureRow.GetCategoriesOfPicturesRows()(0) Is CatOPicsRow) Then
                        'Bild löschen -> Zeile und Datei
                        'Warum sollte das passieren?
                        'Wenn eine Zuordnung gelöscht wurde, kann diese nicht über die Masterzeile mit CategoriesOfPictures abgefragt werden
                        'Schuld war ein Fehler in clsPPDataTreeview.MySQLDrop primary Select wurde verwendet anstatt bisher nur delete durchgeführt wurde.
                        If PictureRow.GetThumbsRows().GetUpperBound(0) = -1 Then
                            ' No thumb rows of this picture are in the dataset here, so they are
                            ' deleted by SQL inside the same transaction.
                            strTmp = "DELETE FROM Thumbs WHERE PictureID = " & PictureRow.ID
                            ExecuteCommand(strTmp, DTrans)
                        End If
                        PictureRow.Delete()
                        fileDeleted = True
                    End If
                    ' The assignment row is deleted in both cases, after the picture when the
                    ' picture goes too.
                    CatOPicsRow.Delete()
                Else
                    'DeleteDateien -> Zeile löschen
                    'Bild löschen -> Zeile und Datei
                    'Warum sollte das passieren?
                    'Wenn eine Zuordnung gelöscht wurde, kann diese nicht über die Masterzeile mit CategoriesOfPictures abgefragt werden
                    'Schuld war ein Fehler in clsPPDataTreeview.MySQLDrop primary Select wurde verwendet anstatt bisher nur delete durchgeführt wurde.
                    If PictureRow.GetThumbsRows().GetUpperBound(0) = -1 Then
                        strTmp = "DELETE FROM Thumbs WHERE PictureID = " & PictureRow.ID
                        ExecuteCommand(strTmp, DTrans)
                    End If
                    PictureRow.Delete()
                    fileDeleted = True
                End If
                ' While blnDontUpdate is set, as DeleteParentCat sets it, nothing is written here
                ' and the tables are saved later by the caller.
                If Not blnDontUpdate Then
                    ' Thumbs and CategoriesOfPictures, which carry PictureID, and Favorites are
                    ' written before the Pictures row. UpdateDTCatOPics gets Nothing and so writes
                    ' every pending CategoriesOfPictures change, not only this picture's.
                    If fileDeleted Then
                        Dim picRows As PicturesRow() = {PictureRow}
                        UpdateDTThumbs(DTrans, Nothing, True)
                        UpdateDTCatOPics(DTrans, Nothing, True)
                        UpdateDTFavorites(DTrans, Nothing, True)
                        UpdateDTPictures(DTrans, picRows, True)
                    Else
                        ' Only an assignment was removed, so only CategoriesOfPictures needs
                        ' writing.
                        UpdateDTCatOPics(DTrans, Nothing, True)
                    End If
                End If
                If LocalTrans Then
                    DTrans.Commit()
                End If
            Catch ex As Exception
                ' A transaction begun here is undone before the choice between rethrowing and
                ' reporting.
                If LocalTrans Then
                    DTrans.Rollback()
                End If
                If Not LocalTrans Then Throw
                clsErrorHandling.HandleError(ex, "dsPP.DeletePicture")
            Finally
                If LocalTrans Then
                    DTrans.Dispose()
                    DTrans = Nothing
                End If
            End Try
        Catch ex As Exception
            ' Errors are reported through HandleError. With a caller's transaction they go to the
            ' caller, who rolls it back.
            If Not LocalTrans AndAlso DTrans IsNot Nothing Then Throw
            clsErrorHandling.HandleError(ex, "dsPP.DeletePicture")
        Finally
            ' Closes the connection only if this call opened it, so a connection the caller left
            ' open stays open.
            If ConWasClosed Then ConPP.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one assignment row and writes only that row; a Nothing row does nothing. While
    ''' _blnDontUpdate is set, UpdateDTCatOPics skips the save, so the row stays deleted in the
    ''' dataset but unsaved.
    ''' </summary>
    Public Sub DeleteCatOPics(ByVal CatOPicsRow As CategoriesOfPicturesRow, Optional ByRef DTrans As SQLiteTransaction = Nothing)
        If Not CatOPicsRow Is Nothing Then
            'Zuordnung löschen
            CatOPicsRow.Delete()
            UpdateDTCatOPics(DTrans, New CategoriesOfPicturesRow() {CatOPicsRow}, True)
        End If

    End Sub

    ''' <summary>
    ''' Removes a category link and, where isOnlyOneParent allows, the child category's pictures,
    ''' its descendants and the category itself. LastIsNotOnlyOneParent marks that a level above was
    ''' kept by another parent; from that point on, nothing below is deleted. Only the top-level
    ''' call fills the dataset, deletes the requested link, saves, commits and accepts; recursive
    ''' calls rethrow to it.
    ''' </summary>
    Public Sub DeleteParentCat(ByVal ParentCategoriesRow As ParentCategoriesRow, Optional ByRef DTrans As SQLiteTransaction = Nothing, Optional ByVal internalRecurse As Boolean = False, Optional ByRef LastIsNotOnlyOneParent As Boolean = False)
        'Löschen eines ParentCategoriesRows
        'LastIsNotOnlyOneParent ist wichtig, damit ab dem "Point of adoption", wenn es also mehr als einen Parent gibt, die Kinder nicht gelöscht werden

        If _ParentCategoriesRow Is Nothing And internalRecurse = False Then
            _ParentCategoriesRow = ParentCategoriesRow
        End If
        clsGlobal.gStatus = "clsDBPP.DeleteParentCat Start deleting ParentCat ParentCat: " & ParentCategoriesRow.CategoriesRowByParentCatParentCat_Cat.Name & " Cat: " & ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.Name
        clsGlobal.SetStatusLabel(clsGlobal.GetLang("Deleting", "Lösche ", "general") & ParentCategoriesRow.CategoriesRowByParentCatParentCat_Cat.Name)
        'Statustext aktualisieren. Bsp "Lösche Picture XY"

        Dim ConWasClosed As Boolean
        Dim LocalTrans As Boolean
        ' A top-level call always starts with the flag False; recursive calls keep the value their
        ' parent handed in.
        If internalRecurse = False Then LastIsNotOnlyOneParent = False
        Try
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                ConWasClosed = True
            End If
            ' Makes DeletePicture skip its own saving while set; the top-level call writes the
            ' tables itself further down.
            blnDontUpdate = True

            Dim fileDeleted As Boolean
            Try
                If DTrans Is Nothing Then
                    'Transaktion aus irgendeinem Grund nicht gestartet?
                    DTrans = ConPP.BeginTransaction()
                    LocalTrans = True
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCat Trasaction created"
                End If
                If internalRecurse = False Then
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCat FilldsPPT"
                    ' Only the top-level call loads the subtree from the database; recursion works
                    ' on the rows already in the dataset.
                    Me.FilldsPPT(ParentCategoriesRow.CategoriesRowByParentCatCat_Cat, DTrans, False, False, False)
                    'PPT nur zum löschen auffüllen
                    Me.FilldsPPT(ParentCategoriesRow.CategoryID, ParentCategoriesRow, DTrans, True, False, False, False, False)
                End If

                If LastIsNotOnlyOneParent = False Then
                    ' The child category's pictures are removed only when isOnlyOneParent, given
                    ' the root link, returns True; otherwise this level switches the flag and
                    ' keeps them.
                    If isOnlyOneParent(ParentCategoriesRow, _ParentCategoriesRow, False) Then

                        clsGlobal.gStatusProgressbar.Maximum = ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows.Length
                        clsGlobal.gStatusProgressbar.Value = 0
                        clsGlobal.gStatusProgressbar.Visible = True

                        ' GetCategoriesOfPicturesRows returns an array, so deleting assignments
                        ' inside the loop does not disturb the enumeration. fillTable True makes
                        ' DeletePicture load each picture's rows first.
                        For Each OfCatRow As CategoriesOfPicturesRow In ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows
                            clsGlobal.gStatus = "clsDBPP.DeleteParentCatDeleting Picture " & OfCatRow.PicturesRow.Name
                            DeletePicture(OfCatRow.PicturesRow, OfCatRow, DTrans, True)
                            ' Guarded so that Value never exceeds Maximum.
                            If clsGlobal.gStatusProgressbar.Maximum > clsGlobal.gStatusProgressbar.Value Then clsGlobal.gStatusProgressbar.Value += 1
                        Next
                    Else
                        LastIsNotOnlyOneParent = True
                    End If
                End If

                '-----------------------------------
                If internalRecurse = False Then
                    ' The visited list is created anew by each top-level call and shared by the
                    ' whole recursion, so a link reached by more than one path, or through a
                    ' cycle, is processed once.
                    _ParentCategoriesRowsDeleted = New System.Collections.ObjectModel.Collection(Of ParentCategoriesRow)
                End If
                _ParentCategoriesRowsDeleted.Add(ParentCategoriesRow)
                '------------------------------------
                For Each pcrow As ParentCategoriesRow In ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatParentCat_Cat
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCatStart DeleteParentCat " & pcrow.CategoriesRowByParentCatParentCat_Cat.Name
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCatStart DeleteCat " & pcrow.CategoriesRowByParentCatCat_Cat.Name

                    ' A link is followed only if it is not the current one, not a category linked
                    ' to itself and not yet visited, and only while the current link is among the
                    ' links returned for pcrow's parent category.
                    If pcrow IsNot ParentCategoriesRow AndAlso pcrow.CategoryID <> pcrow.ParentCategoryID AndAlso Array.IndexOf(pcrow.CategoriesRowByParentCatParentCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat, ParentCategoriesRow) <> -1 AndAlso _ParentCategoriesRowsDeleted.Contains(pcrow) = False Then
                        clsGlobal.gStatus = "clsDBPP.DeleteParentCat Recurse ParentCat: " & pcrow.ID
                        ' The child gets a copy of the flag, so a switch made inside the child
                        ' does not change this level's decision below.
                        Dim childNotOnlyOneParent As Boolean = LastIsNotOnlyOneParent
                        DeleteParentCat(pcrow, DTrans, True, childNotOnlyOneParent)
                    End If
                Next pcrow

                If LastIsNotOnlyOneParent = False Then
                    ' The same test as above decides, after the descendants are handled, whether
                    ' the child category and this link are deleted.
                    If isOnlyOneParent(ParentCategoriesRow, _ParentCategoriesRow, False) Then
                        'Nur löschen, wenn das Kind keine Bilder mehr Enthält!!!!
                        clsGlobal.gStatus = "clsDBPP.DeleteParentCatDeleting CategoriesRow " & ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.Name

                        ParentCategoriesRow.CategoriesRowByParentCatCat_Cat.Delete()
                        ParentCategoriesRow.Delete()
                        fileDeleted = True
                    Else
                        LastIsNotOnlyOneParent = True
                        fileDeleted = False

                    End If
                Else
                    fileDeleted = False

                End If

                'nur die Verbindung löschen
                If fileDeleted = False Then
                    ' For a kept category, SetImagesOfParentCat is called only when NumParents
                    ' returns exactly 2.
                    If NumParents(ParentCategoriesRow.CategoriesRowByParentCatCat_Cat, Nothing) = 2 Then
                        _DataTree.SetImagesOfParentCat(ParentCategoriesRow, True)
                    End If
                End If
                '-----------------------
                If internalRecurse = False Then
                    ' The link the caller asked to delete is removed here, even when its child
                    ' category was kept.
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCat Delete ParentCat"
                    ParentCategoriesRow.Delete()
                End If
                '-----------------------
                If internalRecurse = False Then
                    ' The root is cleared and blnDontUpdate reset before the saves.
                    ' ParentCategories, CategoriesOfPictures, Thumbs and Favorites are written
                    ' before Pictures and Categories, each with AcceptChanges False, so no row is
                    ' accepted before every table has been written.
                    _ParentCategoriesRow = Nothing
                    blnDontUpdate = False
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCat UpdateDTParentCat"
                    UpdateDTParentCat(DTrans, Nothing, False)
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCat UpdateDTCatOPics"
                    UpdateDTCatOPics(DTrans, Nothing, False)
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCat UpdateDTThumbs"
                    UpdateDTThumbs(DTrans, Nothing, False)
                    UpdateDTFavorites(DTrans, Nothing, False)
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCat UpdateDTPictures"
                    UpdateDTPictures(DTrans, Nothing, False)
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCat UpdateDTCat"
                    UpdateDTCat(DTrans, Nothing, False)
                    If LocalTrans Then
                        clsGlobal.gStatus = "clsDBPP.DeleteParentCat Dtrans.commit"
                        DTrans.Commit()
                    End If
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCat AcceptChanges"
                    ' Rows are accepted only after all tables are written and any local
                    ' transaction has committed.
                    Me.Pictures.AcceptChanges()
                    Me.Categories.AcceptChanges()
                    Me.ParentCategories.AcceptChanges()
                    Me.CategoriesOfPictures.AcceptChanges()
                    Me.Thumbs.AcceptChanges()
                    Me.Favorites.AcceptChanges()
                End If
            Catch ex As Exception
                ' Each table is reset to its last accepted state before the rethrow; recursive
                ' levels do this too on their way up.
                clsGlobal.gStatus = "clsDBPP.DeleteParentCat RejectChanges"
                Me.Pictures.RejectChanges()
                Me.Categories.RejectChanges()
                Me.ParentCategories.RejectChanges()
                Me.CategoriesOfPictures.RejectChanges()
                Me.Thumbs.RejectChanges()
                Me.Favorites.RejectChanges()
                If LocalTrans Then
                    DTrans.Rollback()
                End If
                Me.RejectChanges()
                Throw ex
            Finally
                If LocalTrans Then
                    clsGlobal.gStatus = "clsDBPP.DeleteParentCat Dtrans.Dispose"
                    DTrans.Dispose()
                    DTrans = Nothing
                End If
                blnDontUpdate = False
            End Try

            ' Reached only when no exception left the inner block.
            clsGlobal.gStatusProgressbar.Visible = False
        Catch ex As Exception
            ' Recursive calls pass the error up, so only the top-level call reports it.
            If internalRecurse Then Throw
            clsErrorHandling.HandleError(ex, "dsPP.DeleteParentCat")
        Finally
            If ConWasClosed Then
                clsGlobal.gStatus = "clsDBPP.DeleteParentCat Conpp.Close"
                ConPP.Close()
            End If
            If internalRecurse = False Then
                _ParentCategoriesRow = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes pending changes of seven tables in one transaction. It returns at once when
    ''' blnDontUpdate is set or the dataset has no changes. Errors come back wrapped in
    ''' ApplicationException.
    ''' </summary>
    Public Sub UpdateAll(Optional ByRef DTrans As SQLiteTransaction = Nothing)
        If blnDontUpdate Then Return
        If Not (Me.HasChanges()) Then Exit Sub
        Dim EnableConnection As Boolean 'After creation of new PP DB, all is done with open connection. But afterwards not
        Dim LocalTrans As Boolean
        If ConPP.State = ConnectionState.Closed Then
            ConPP.Open()
            EnableConnection = True
        End If
        Try
            If DTrans Is Nothing Then
                DTrans = ConPP.BeginTransaction()
                LocalTrans = True
            End If
            Try
                ' Each table is written with AcceptChanges False, so a failure in a later table
                ' can still reject every change; link tables go before Pictures and Categories.
                UpdateDTParentCat(DTrans, Nothing, False)
                UpdateDTCatOPics(DTrans, Nothing, False)
                UpdateDTThumbs(DTrans, Nothing, False)
                UpdateDTPictures(DTrans, Nothing, False)
                UpdateDTCat(DTrans, Nothing, False)
                UpdateDTFavorites(DTrans, Nothing, False)
                UpdateDTFavFolder(DTrans, Nothing, False)
                ' With a caller's transaction, neither the commit nor AcceptChanges happens here,
                ' and both are left to the caller.
                If LocalTrans Then
                    DTrans.Commit()
                    AcceptChanges()
                End If
            Catch ex As Exception
                If LocalTrans Then
                    DTrans.Rollback()
                    RejectChanges()
                End If
                ' The outer Catch wraps this again, so callers receive two nested
                ' ApplicationExceptions around the original error.
                Throw New ApplicationException("clsDBPP.UpdateAll Error", ex)
            End Try
        Catch ex As Exception
            Throw New ApplicationException("clsDBPP.UpdateAll Error", ex)
        Finally
            If EnableConnection Then
                ConPP.Close()
            End If
            If LocalTrans Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Single-row form that writes Row in the given or its own transaction. Its argument order
    ''' differs from the main overload, which takes the transaction first.
    ''' </summary>
    Public Function UpdateDTCat(ByRef Row As CategoriesRow, Optional ByVal AcceptChanges As Boolean = True, Optional ByRef dTrans As SQLiteTransaction = Nothing) As Boolean
        Return UpdateDTCat(dTrans, New CategoriesRow() {Row}, AcceptChanges)
    End Function

    ''' <summary>
    ''' Writes pending Categories changes, for the whole table when Rows is Nothing or for Rows
    ''' alone, and returns True. While _blnDontUpdate is set it writes nothing and returns False,
    ''' the default value. On failure it rejects the same rows when AcceptChanges is True, rolls
    ''' back a local transaction and throws.
    ''' </summary>
    Public Function UpdateDTCat(Optional ByRef dTrans As SQLiteTransaction = Nothing, Optional ByRef Rows As CategoriesRow() = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        If _blnDontUpdate Then Exit Function
        clsGlobal.gStatus = "dsPP.UpdateDTCat Start"
        Dim EnableConnection As Boolean
        Dim LocalTrans As Boolean
        Dim param As SQLiteParameter
        Dim param2 As SQLiteParameter

        Try
            ' Built only on first use and kept on _daCat; the parameters are added in the same
            ' order as the ? marks in the SQL.
            If _daCat.InsertCommand Is Nothing Then
                _daCat.InsertCommand = New SQLiteCommand("INSERT INTO Categories(ID, [Name]) VALUES (?, ?)", ConPP)
                param = _daCat.InsertCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                param.Direction = ParameterDirection.Input
                param.SourceVersion = DataRowVersion.Current
                param2 = New SQLiteParameter("@Name", DbType.String, 0, ParameterDirection.Input, False, 0, 0, "Name", DataRowVersion.Current, Nothing)
                _daCat.InsertCommand.Parameters.Add(param2)
            End If

            If _daCat.UpdateCommand Is Nothing Then
                _daCat.UpdateCommand = New SQLiteCommand("Update Categories Set [Name] = ? WHERE ID = ?", ConPP)
                param2 = New SQLiteParameter("@Name", DbType.String, 0, ParameterDirection.Input, False, 0, 0, "Name", DataRowVersion.Current, Nothing)
                _daCat.UpdateCommand.Parameters.Add(param2)
                param = _daCat.UpdateCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                param.Direction = ParameterDirection.Input
                ' The WHERE uses the original ID, so a row whose ID was changed is still found by
                ' its stored key.
                param.SourceVersion = DataRowVersion.Original
            End If

            If _daCat.DeleteCommand Is Nothing Then
                _daCat.DeleteCommand = New SQLiteCommand("Delete FROM Categories WHERE ID = ?", ConPP)
                param = _daCat.DeleteCommand.Parameters.Add("@ID", DbType.Int32, 4, "ID")
                param.Direction = ParameterDirection.Input
                param.SourceVersion = DataRowVersion.Current
            End If

            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                EnableConnection = True
            End If

            If dTrans Is Nothing Then
                dTrans = ConPP.BeginTransaction()
                LocalTrans = True
            End If
            ' Every call points the cached commands at the current transaction, because the
            ' transaction of an earlier call may already be disposed.
            Me._daCat.InsertCommand.Transaction = dTrans
            Me._daCat.DeleteCommand.Transaction = dTrans
            Me._daCat.UpdateCommand.Transaction = dTrans

            If Rows Is Nothing Then
                Me._daCat.Update(Me.Categories)
            Else
                Me._daCat.Update(Rows)
            End If
            If LocalTrans Then
                dTrans.Commit()
            End If
            If AcceptChanges Then
                If Rows Is Nothing Then
                    Me.Categories.AcceptChanges()
                Else
                    For Each row As CategoriesRow In Rows
                        ' Deleted and detached rows are skipped; with the adapter's default
                        ' AcceptChangesDuringUpdate, written deleted rows are already Detached
                        ' after Update.
                        If Not row.RowState = DataRowState.Deleted AndAlso Not row.RowState = DataRowState.Detached Then row.AcceptChanges()
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            ' The AcceptChanges flag also controls rejection: with False, as UpdateAll and
            ' DeleteParentCat pass it, the caller resets the rows itself.
            If AcceptChanges Then
                If Rows Is Nothing Then
                    Me.Categories.RejectChanges()
                Else
                    For Each row As CategoriesRow In Rows
                        If Not row.RowState = DataRowState.Deleted AndAlso Not row.RowState = DataRowState.Detached Then row.RejectChanges()
                    Next
                End If
            End If
            If LocalTrans Then
                dTrans.Rollback()
            End If
            Throw New ApplicationException("dsPP.UpdateDTCat Error!", ex)
        Finally
            param = Nothing
            param2 = Nothing
            If EnableConnection Then
                ConPP.Close()
            End If
            ' Only a transaction begun here is disposed and its ByRef variable cleared; a caller's
            ' transaction stays usable.
            If LocalTrans Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Saves pending CategoriesOfPictures changes, the whole table (Rows Nothing) or only the given
    ''' rows, in the same way as UpdateDTCat.
    ''' </summary>
    Public Function UpdateDTCatOPics(Optional ByRef dTrans As SQLiteTransaction = Nothing, Optional ByRef Rows As CategoriesOfPicturesRow() = Nothing, Optional ByVal AcceptChanges As Boolean = True) As Boolean
        ' Like UpdateDTCat, returns False without writing while _blnDontUpdate is set.
        If _blnDontUpdate Then Exit Function
        clsGlobal.gStatus = "dsPP.UpdateDTCatOPics Start"
        Dim EnableConnection As Boolean
        Dim LocalTrans As Boolean
        Try
            ' The ? placeholders are bound by position, so the parameters follow the order of the SQL.
            If _daCatOPics.InsertCommand Is Nothing Then
                _daCatOPics.InsertCommand = New SQLiteCommand("INSERT INTO CategoriesOfPictures(ID, PictureID, CategoryID, Position) VALUES (?, ?, ?, ?)", ConPP)
                For Each col As String In New String() {"ID", "PictureID", "CategoryID", "Position"}
                    _daCatOPics.InsertCommand.Parameters.Add("@" & col, DbType.Int64, 8, col).SourceVersion = DataRowVersion.Current
                Next
            End If
            If _daCatOPics.UpdateCommand Is Nothing Then
                _daCatOPics.UpdateCommand = New SQLiteCommand("UPDATE CategoriesOfPictures SET PictureID = ?, CategoryID = ?, Position = ? WHERE ID = ?", ConPP)
                For Each col As String In New String() {"PictureID", "CategoryID", "Position"}
                    _daCatOPics.UpdateCommand.Parameters.Add("@" & col, DbType.Int64, 8, col).SourceVersion = DataRowVersion.Current
                Next
                ' ID is added last because it fills the WHERE placeholder at the end of the
                ' statement, and it takes the original value.
                _daCatOPics.UpdateCommand.Parameters.Add("@ID", DbType.Int64, 8, "ID").SourceVersion = DataRowVersion.Original
            End If
            If _daCatOPics.DeleteCommand Is Nothing Then
                _daCatOPics.DeleteCommand = New SQLiteCommand("DELETE FROM CategoriesOfPictures WHERE ID = ?", ConPP)
                ' Deleted rows have no current version, so the key is read from the original one.
                _daCatOPics.DeleteCommand.Parameters.Add("@ID", DbType.Int64, 8, "ID").SourceVersion = DataRowVersion.Original
            End If

            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                EnableConnection = True
            End If
            If dTrans Is Nothing Then
                dTrans = ConPP.BeginTransaction()
                LocalTrans = True
            End If
            _daCatOPics.InsertCommand.Transaction = dTrans
            _daCatOPics.UpdateCommand.Transaction = dTrans
            _daCatOPics.DeleteCommand.Transaction = dTrans

            If Rows Is Nothing Then
                _daCatOPics.Update(Me.CategoriesOfPictures)
            Else
                _daCatOPics.Update(Rows)
            End If
            If LocalTrans Then dTrans.Commit()
            If AcceptChanges Then
                If Rows Is Nothing Then
                    Me.CategoriesOfPictures.AcceptChanges()
                Else
                    For Each row As CategoriesOfPicturesRow In Rows
                        If Not row.RowState = DataRowState.Deleted AndAlso Not row.RowState = DataRowState.Detached Then row.AcceptChanges()
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            If AcceptChanges Then
                If Rows Is Nothing Then
                    Me.CategoriesOfPictures.RejectChanges()
                Else
                    For Each row As CategoriesOfPicturesRow In Rows
                        If Not row.RowState = DataRowState.Deleted AndAlso Not row.RowState = DataRowState.Detached Then row.RejectChanges()
                    Next
                End If
            End If
            If LocalTrans Then dTrans.Rollback()
            Throw New ApplicationException("dsPP.UpdateDTCatOPics Error!", ex)
        Finally
            If EnableConnection Then ConPP.Close()
            If LocalTrans Then
                dTrans.Dispose()
                dTrans = Nothing
            End If
        End Try
    End Function

End Class
