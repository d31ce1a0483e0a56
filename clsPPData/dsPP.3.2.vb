' Loads rows from the SQLite connection ConPP into this typed dataset's tables, looks up loaded
' favorites, rewrites stored folder paths and collects parent-category chains. Most methods open
' ConPP only when it is closed and close it again in their Finally block, so a caller that already
' holds the connection open, for instance around a transaction, keeps it open. Both FilldsPPT
' overloads keep _Initializing True while they fill. When filling CategoriesOfPictures or
' ParentCategories raises a ConstraintException, they remove the offending rows and go on. The
' ParentCategoryID overload can recurse through related categories, sharing the field w between
' the nested calls.
Imports System.Collections.ObjectModel
Imports LibBrabeTro
Imports System.Threading

Partial Public Class dsPP
	Inherits Global.System.Data.DataSet

	''' <summary>
	''' Category IDs already filled during one recursive FilldsPPT run; it is recreated only by the
	''' outermost call, when InternalRecurse is False, and is shared by all nested calls on this
	''' instance.
	''' </summary>
	Private w As Collection(Of Long)

	''' <summary>
	''' Filters only the Favorites rows already in memory and never queries the database, so
	''' Favorites must have been filled first (for example by FilldsPPT with blnInitFav). Nothing
	''' selects favorites without a folder; a folder with ID 5 gives the filter "FolderID = 5".
	''' </summary>
	Public Function GetFavoritesOfFolder(ByVal FolderRow As FavFolderRow) As FavoritesRow()

		Dim Qry As String = ""

		If FolderRow Is Nothing Then
			Qry = "FolderID IS Null"
		Else
			Qry = "FolderID = " & FolderRow.ID
		End If

		Try

			Return CType(Me.Favorites.Select(Qry), FavoritesRow())

		Catch ex As Exception
			Throw New ApplicationException("dsPP.GetFavoritesOfFolder: " & ex.Message, ex.InnerException)
		End Try


	End Function


	''' <summary>
	''' Loads the Pictures rows whose File equals the given path, adding them to what the table
	''' already holds, then returns the first matching row in memory, or Nothing. Errors go to
	''' clsErrorHandling and also yield Nothing.
	''' </summary>
	Public Function FillDTPicturesByFile(ByVal File As String, Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing) As PicturesRow

		' A Static local in an instance method exists once per dataset instance; with an initial
		' count of 1, only one caller at a time runs this method on the same instance.
		Static Sem As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)

		Dim DBOP As SQLite.SQLiteParameter

		Dim TransWasNothing As Boolean

		Try

			Sem.WaitOne()

			ClsGlobal.gStatus = "clsDBPP.FillDTPicturesByFile Start"

			Dim Qry As String = "Select * FROM Pictures " _
				& "WHERE File = ?"

			Try

				' TransWasNothing records only that this method opened ConPP, so the Finally block
				' closes the connection just in that case.
				If ConPP.State = ConnectionState.Closed Then
					ConPP.Open()

					TransWasNothing = True

				End If

				Using CMD As New SQLite.SQLiteCommand(Qry, ConPP)

					DBOP = CMD.Parameters.Add("@File", DbType.String, 0)
					DBOP.Direction = ParameterDirection.Input
					DBOP.Value = File
					' A transaction passed in must belong to ConPP; with Nothing the query runs
					' without one.
					CMD.Transaction = DTrans

					Using DA As New SQLite.SQLiteDataAdapter(CMD)

						DA.Fill(Me, "Pictures")

					End Using

				End Using


				' The lookup runs against the in-memory table, so it also finds a matching row
				' that was loaded earlier, even when the database returned nothing this time.
				Dim drTest() As DataRow = Me.Pictures.Select("File = " & clsTools.MakeFitForQueryP(File, True))

				' An empty Select result has an upper bound of -1.
				If drTest.GetUpperBound(0) > -1 Then

					Return CType(drTest(0), PicturesRow)
				Else


					Return Nothing

				End If


			Catch ex As Exception
				clsErrorHandling.HandleError(ex, "dsPP.FillDTPicturesByFile")

				Return Nothing

			Finally
				If TransWasNothing Then
					ConPP.Close()

				End If

			End Try

		Finally
			' The release sits in the outer Finally, so it runs even when the inner block returns
			' or handles an error.
			Sem.Release()

		End Try

	End Function


	''' <summary>
	''' A negative CategoryID loads every link row; any other value loads only that category's
	''' links. The method does not open ConPP itself, so it relies on DataAdapter.Fill opening and
	''' closing a closed connection.
	''' </summary>
	Friend Sub FillCatOPics(ByVal CategoryID As Long, Optional ByRef Dtrans As SQLite.SQLiteTransaction = Nothing)

		Dim DBOP As SQLite.SQLiteParameter

		Dim Qry As String = ""

		If CategoryID >= 0 Then
			Qry = "Select * FROM CategoriesOfPictures " _
				& "WHERE CategoryID = ?"
		Else
			Qry = "Select * FROM CategoriesOfPictures"
		End If


		Using CMD As New SQLite.SQLiteCommand(Qry, ConPP)

			CMD.Transaction = Dtrans

			If CategoryID >= 0 Then
				DBOP = CMD.Parameters.Add("@CategoryID", DbType.Int64, 8)
				DBOP.Direction = ParameterDirection.Input
				DBOP.Value = CategoryID
			End If

			Using DA As New SQLite.SQLiteDataAdapter(CMD)

				DA.Fill(Me, "CategoriesOfPictures")

			End Using

		End Using

	End Sub

	''' <summary>
	''' Rewrites stored paths from OldFolder to NewFolder in Pictures.File and
	''' ParentCategories.Folder inside one transaction, then reloads the dataset through the
	''' FilldsPPT overload that takes a folder. The result is ExecuteCommand's value for the
	''' ParentCategories update, because the Pictures value is overwritten.
	''' </summary>
	Public Function ChangeFolderInDatabase(ByVal OldFolder As String, ByVal NewFolder As String, Optional ByRef Dtrans As SQLite.SQLiteTransaction = Nothing) As Integer
		Dim qry As String
		Dim TransWasNothing As Boolean
		Dim TransWasNothing2 As Boolean
		Dim RetVal As Integer

		If String.IsNullOrEmpty(OldFolder) OrElse String.IsNullOrEmpty(NewFolder) Then
			Throw New ApplicationException("Folder must not be empty!")
		End If

		If ConPP.State = ConnectionState.Closed Then
			ConPP.Open()
			TransWasNothing = True
		End If

		' With no transaction from the caller, this method owns the one it creates: it commits or
		' rolls it back, disposes it and resets the ByRef argument to Nothing.
		If Dtrans Is Nothing Then
			Dtrans = ConPP.BeginTransaction()
			TransWasNothing2 = True
		End If

		Try

			' Matching the folder itself or OldPrefix followed by % keeps sibling folders out.
			' With OldFolder "C:\Pics" and NewFolder "D:\Photos", "C:\Pics\a.jpg" becomes
			' "D:\Photos\a.jpg", while "C:\Pics2\a.jpg" does not match.
			Dim OldPrefix As String = If(OldFolder.EndsWith(IO.Path.DirectorySeparatorChar), OldFolder, OldFolder & IO.Path.DirectorySeparatorChar)
			qry = "Update Pictures  Set File = REPLACE(File," & clsTools.MakeFitForQueryP(OldFolder, True) & "," & clsTools.MakeFitForQueryP(NewFolder, True) & ") WHERE (File = " & clsTools.MakeFitForQueryP(OldFolder, True) & " OR File LIKE " & clsTools.MakeFitForQueryP(OldPrefix & "%", True) & ")"
			RetVal = ExecuteCommand(qry, Dtrans)

			qry = "Update ParentCategories  Set Folder = REPLACE(Folder," & clsTools.MakeFitForQueryP(OldFolder, True) & "," & clsTools.MakeFitForQueryP(NewFolder, True) & ") WHERE (Folder = " & clsTools.MakeFitForQueryP(OldFolder, True) & " OR Folder LIKE " & clsTools.MakeFitForQueryP(OldPrefix & "%", True) & ")"
			RetVal = ExecuteCommand(qry, Dtrans)

			FilldsPPT(NewFolder, Dtrans, False)

			If TransWasNothing2 Then
				Dtrans.Commit()
			End If

		Catch ex As Exception
			If TransWasNothing2 Then
				Dtrans.Rollback()
			End If

			Throw ex
		Finally
			If TransWasNothing Then
				ConPP.Close()
			End If

			If TransWasNothing2 Then
				Dtrans.Dispose()
				Dtrans = Nothing
			End If
		End Try

		Return RetVal

	End Function

	''' <summary>
	''' Returns the ParentCategories row with this ID, extended by GetParentsOfPcat with the rows of
	''' its ancestor chain.
	''' </summary>
	Public Function GetParentCategoriesRowsOfParentCategoryID(ByVal ParentCategoryID As Long) As DataTable
		Dim Qry = "Select * FROM ParentCategories " _
			& "WHERE ID = " & ParentCategoryID


		ClsGlobal.gStatus = "clsDBPP.GetParentCategoriesRowsOfParenCategoryID qry: " & Qry
		Dim DT As DataTable = GetDataTable(Qry, Nothing, Nothing)

		GetParentsOfPcat(DT)

		Return DT

	End Function

	''' <summary>
	''' Follows the chain upward from the last row: it fetches the rows whose CategoryID is that
	''' row's ParentCategoryID and appends them to dt. For example, a row (CategoryID 7, Parent 3)
	''' fetches (3, 1), then (1, 1), and the walk stops because 1 is its own parent.
	''' </summary>
	Private Sub GetParentsOfPcat(ByRef dt As DataTable)
		Dim PID As Integer

		If dt.Rows.Count > 0 Then

			PID = CType(dt.Rows(dt.Rows.Count - 1).Item("ParentCategoryID"), Integer)

			Dim drTest() As DataRow = dt.Select("CategoryID = " & PID)

			' If the parent is already in dt, the walk ends, which keeps a cyclic chain from
			' looping forever.
			If drTest.GetUpperBound(0) = -1 Then

				Dim Qry = "Select * FROM ParentCategories " _
					& "WHERE CategoryID = " & PID

				ClsGlobal.gStatus = "clsDBPP.GetParentsOfCatqry: " & Qry

				Dim RowsBefore As Integer = dt.Rows.Count
				GetDataTable(Qry, Nothing, dt)

				' The walk continues only when the query added rows and the newest row is not its
				' own parent.
				If dt.Rows.Count > RowsBefore AndAlso CType(dt.Rows(dt.Rows.Count - 1).Item("ParentCategoryID"), Integer) _
					<> CType(dt.Rows(dt.Rows.Count - 1).Item("CategoryID"), Integer) Then

					GetParentsOfPcat(dt)

				End If
			End If

		End If


	End Sub

	''' <summary>
	''' Loads the pictures and picture links of one category, optionally the thumbnails and the
	''' favorites. The Categories table is not filled here, so the category rows must already be in
	''' memory.
	''' </summary>
	Public Overloads Sub FilldsPPT(ByVal CategoryRow As CategoriesRow, _
										 Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing, _
								   Optional ByVal blnInitFav As Boolean = False, _
								   Optional ByVal blnDontFillPictures As Boolean = False, _
								   Optional ByVal blnFillThumbs As Boolean = False)

		Dim TransWasNothing As Boolean
		Dim DBOP As SQLite.SQLiteParameter
		Dim Qry As String

		ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Start Cat: " & CategoryRow.ID

		Dim CategoryID As Long = CategoryRow.ID

		' Stays True for the whole fill and is reset in Finally even when an error occurs.
		_Initializing = True

		Try

			Me.DataSetName = "dsPP"

			If ConPP.State = ConnectionState.Closed Then
				ConPP.Open()

				TransWasNothing = True

			End If

			If Not blnDontFillPictures Then

				ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill Pictures"

				' With blnInitFav the query also loads every picture referenced by Favorites, in
				' addition to the category's own pictures.
				Qry = "Select * FROM Pictures " _
					& "WHERE ID IN (Select PictureID FROM CategoriesOfPictures " _
					& "WHERE CategoryID = ?)" _
					& If(blnInitFav, " OR ID IN (Select PictureID FROM Favorites)", "")

				ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill Pictures Create Command: " & Qry

				Using CMD As New SQLite.SQLiteCommand(Qry, ConPP)

					CMD.Transaction = DTrans

					ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill Pictures Add Parameter"

					DBOP = CMD.Parameters.Add("@CategoryID", DbType.Int64, 8)
					DBOP.Direction = ParameterDirection.Input
					DBOP.Value = CategoryID

					ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill Pictures Create Adapter"

					Using DA As New SQLite.SQLiteDataAdapter(CMD)

						DA.Fill(Me, "Pictures")

					End Using

				End Using

			End If

			' Pictures are filled before the link rows so that the orphan check below can find
			' each link's PicturesRow.
			If Not blnDontFillPictures Then

				ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill CatOPics"


				Qry = "Select * FROM CategoriesOfPictures " _
						& "WHERE CategoryID = ?"

				Using CMD As New SQLite.SQLiteCommand(Qry, ConPP)

					CMD.Transaction = DTrans

					DBOP = CMD.Parameters.Add("@CategoryID", DbType.Int64, 8)
					DBOP.Direction = ParameterDirection.Input
					DBOP.Value = CategoryID

					Using DA As New SQLite.SQLiteDataAdapter(CMD)
						Try
							DA.Fill(Me, "CategoriesOfPictures")

						Catch ex As ConstraintException


							' A link counts as orphaned when its Categories or Pictures row is not
							' in this dataset, whether or not that row exists in the database. The
							' deletions and the duplicate removal are then passed to
							' UpdateDTCatOPics with the transaction.
							For Each CatOPicsRow As dsPP.CategoriesOfPicturesRow In Me.CategoriesOfPictures
								If CatOPicsRow.CategoriesRow Is Nothing OrElse _
									CatOPicsRow.PicturesRow Is Nothing Then


									CatOPicsRow.Delete()

								End If


							Next

							DeleteDoubleEntriesFromCatOPics(DTrans)

							Me.UpdateDTCatOPics(DTrans, Nothing, True)


							' Turning constraints back on re-checks every table, and any violation
							' still left throws here, where the outer handler wraps it.
							Me.EnforceConstraints = True


						End Try
					End Using

				End Using

			End If
			ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) FillThumbs"

			' Thumbs are loaded only for pictures linked to this category, not for the extra
			' favorite pictures.
			If blnFillThumbs Then

				Qry = "Select * FROM Thumbs where PictureID IN (Select ID FROM Pictures " _
						& "WHERE ID IN (Select PictureID FROM CategoriesOfPictures " _
						& "WHERE CategoryID = ?))"


				Using CMD As New SQLite.SQLiteCommand(Qry, ConPP)

					DBOP = CMD.Parameters.Add("@CategoryID", DbType.Int64, 8)
					DBOP.Direction = ParameterDirection.Input
					DBOP.Value = CategoryID

					Using DAThumbs As New SQLite.SQLiteDataAdapter(CMD)

						DAThumbs.Fill(Me, "Thumbs")

					End Using

				End Using

			End If
			''DATBASE UPDATE: Favorites
			If blnInitFav Then

				ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill FavFolder"

				' FavFolder and Favorites are loaded only while empty, so repeated calls keep the
				' rows from the first load.
				If Me.FavFolder.Rows.Count = 0 Then
					Using DAFavFolder As New SQLite.SQLiteDataAdapter("Select * FROM FavFolder", ConPP)
						DAFavFolder.SelectCommand.Transaction = DTrans
						DAFavFolder.Fill(Me, "FavFolder")
					End Using
				End If


				If Me.Favorites.Rows.Count = 0 Then

					ClsGlobal.gStatus = "clsDBPP.FilldsPPT(CategoryRow) Fill Favorites"

					Using DAFavorites As New SQLite.SQLiteDataAdapter("Select * FROM Favorites", ConPP)
						DAFavorites.SelectCommand.Transaction = DTrans
						DAFavorites.Fill(Me, "Favorites")
					End Using
				End If
			End If

		Catch ex As Exception
			' Every failure is rethrown with the original exception as its inner exception.
			Throw New ApplicationException("clsDBPP.FilldsPPT(CategoryRow) Error!", ex)

		Finally
			If TransWasNothing Then
				ConPP.Close()

			End If

			_Initializing = False

		End Try


	End Sub

	''' <summary>
	''' Loads, for every category whose ParentCategoryID matches, the pictures, the Categories rows,
	''' the picture links, the ParentCategories rows and optionally the thumbnails and favorites.
	''' With Recurse it then descends through related categories.
	''' </summary>
	Public Overloads Sub FilldsPPT(ByVal ParentCategoryID As Long, ByVal ParentCategoryRow As ParentCategoriesRow, _
										 Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing, _
								   Optional ByVal Recurse As Boolean = False, _
								   Optional ByRef InternalRecurse As Boolean = False, _
								   Optional ByVal blnInitFav As Boolean = False, _
								   Optional ByVal blnDontFillPictures As Boolean = False, _
								   Optional ByVal blnFillThumbs As Boolean = False)


		Dim TransWasNothing As Boolean
		Dim DBOP As SQLite.SQLiteParameter
		Dim Qry As String

		ClsGlobal.gStatus = "clsDBPP.FilldsPPT Start PCat: " & ParentCategoryID

		_Initializing = True

		Try

			Me.DataSetName = "dsPP"

			If ConPP.State = ConnectionState.Closed Then
				ConPP.Open()

				TransWasNothing = True

			End If

			If Not blnDontFillPictures Then

				ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Pictures"

				Qry = "Select * FROM Pictures " _
					& "WHERE ID IN (Select PictureID FROM CategoriesOfPictures " _
					& "WHERE CategoryID IN (Select CategoryID FROM ParentCategories WHERE ParentCategoryID = ?)) " _
					& If(blnInitFav, "OR ID IN (Select PictureID FROM Favorites)", "")

				ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Pictures Create Command"

				Using CMD As New SQLite.SQLiteCommand(Qry, ConPP)

					CMD.Transaction = DTrans

					ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Pictures Add Parameter"

					DBOP = CMD.Parameters.Add("@CategoryID", DbType.Int32, 4)
					DBOP.Direction = ParameterDirection.Input
					DBOP.Value = ParentCategoryID

					ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Pictures Create Adapter"

					Using DA As New SQLite.SQLiteDataAdapter(CMD)

						DA.Fill(Me, "Pictures")

					End Using

				End Using

			End If
			' Categories are filled before the link rows so that the orphan check below finds each
			' link's CategoriesRow.
			ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Categories"

			Qry = "Select * FROM Categories " _
				& "WHERE ID IN (Select CategoryID FROM ParentCategories WHERE ParentCategoryID = ?)"

			Using CMD As New SQLite.SQLiteCommand(Qry, ConPP)

				CMD.Transaction = DTrans

				DBOP = CMD.Parameters.Add("@CategoryID", DbType.Int32, 4)
				DBOP.Direction = ParameterDirection.Input
				DBOP.Value = ParentCategoryID

				Using DA As New SQLite.SQLiteDataAdapter(CMD)

					DA.Fill(Me, "Categories")

				End Using

			End Using

			If Not blnDontFillPictures Then


				ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill CatOPics"


				Qry = "Select * FROM CategoriesOfPictures " _
					& "WHERE CategoryID IN (Select CategoryID FROM ParentCategories WHERE ParentCategoryID = ?)"

				Using CMD As New SQLite.SQLiteCommand(Qry, ConPP)

					CMD.Transaction = DTrans

					DBOP = CMD.Parameters.Add("@CategoryID", DbType.Int32, 4)
					DBOP.Direction = ParameterDirection.Input
					DBOP.Value = ParentCategoryID

					Using DA As New SQLite.SQLiteDataAdapter(CMD)
						Try
							DA.Fill(Me, "CategoriesOfPictures")

						Catch ex As ConstraintException


							For Each CatOPicsRow As dsPP.CategoriesOfPicturesRow In Me.CategoriesOfPictures
								If CatOPicsRow.CategoriesRow Is Nothing OrElse _
									CatOPicsRow.PicturesRow Is Nothing Then


									CatOPicsRow.Delete()

								End If


							Next

							DeleteDoubleEntriesFromCatOPics(DTrans)

							Me.UpdateDTCatOPics(DTrans, Nothing, True)


							Me.EnforceConstraints = True


						End Try
					End Using

				End Using

			End If
			ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill ParentCategories"

			' Rows are added in category-name order.
			Qry = "Select ParentCategories.* FROM ParentCategories " _
				& "INNER JOIN Categories ON Categories.ID = ParentCategories.CategoryID " _
				& "WHERE ParentCategories.ParentCategoryID = ? " _
				& "ORDER BY Categories.Name"

			Using CMD As New SQLite.SQLiteCommand(Qry, ConPP)

				CMD.Transaction = DTrans

				DBOP = CMD.Parameters.Add("@CategoryID", DbType.Int32, 4)
				DBOP.Direction = ParameterDirection.Input
				DBOP.Value = ParentCategoryID

				Using DA As New SQLite.SQLiteDataAdapter(CMD)

					Dim i As Integer

					' At most three Fill attempts are made. After each ConstraintException,
					' nonexistent entries and this parent's in-memory rows are removed; from the
					' second failure on, duplicates are removed as well. After the third failure
					' the loop ends with no rows for this parent.
					Do
						Try
							DA.Fill(Me, "ParentCategories")
							Exit Do

						Catch ex As ConstraintException

							ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill ParentCategories Constraintexception"

							RemoveNonExistentEntrysFROMParentCategories()

							i += 1

							For Each Row As DataRow In Me.ParentCategories.Select("ParentCategoryID = " & ParentCategoryID)
								Me.ParentCategories.Rows.Remove(Row)
							Next


							If i >= 2 Then

								RemoveDoubleEntriesFromParentCategories()

								If i >= 3 Then
									Exit Do
								End If

							End If
						End Try
					Loop

				End Using

			End Using

			If blnFillThumbs Then
				ClsGlobal.gStatus = "clsDBPP.FilldsPPT FillThumbs"

				Qry = "Select * FROM Thumbs where PictureID IN (Select ID FROM Pictures " _
						& "WHERE ID IN (Select PictureID FROM CategoriesOfPictures " _
						& "WHERE CategoryID IN (Select CategoryID FROM ParentCategories " _
						& "WHERE ParentCategoryID = ?)))"

				Using CMD As New SQLite.SQLiteCommand(Qry, ConPP)


					DBOP = CMD.Parameters.Add("@CategoryID", DbType.Int32, 4)
					DBOP.Direction = ParameterDirection.Input
					DBOP.Value = ParentCategoryID

					Using DAThumbs As New SQLite.SQLiteDataAdapter(CMD)

						DAThumbs.Fill(Me, "Thumbs")

					End Using

				End Using

			End If


			''DATABASE UPDATE: Favorites
			If blnInitFav Then



				ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill FavFolder"

				If Me.FavFolder.Rows.Count = 0 Then
					Using DAFavFolder As New SQLite.SQLiteDataAdapter("Select * FROM FavFolder", ConPP)
						DAFavFolder.SelectCommand.Transaction = DTrans
						DAFavFolder.Fill(Me, "FavFolder")
					End Using
				End If


				If Me.Favorites.Rows.Count = 0 Then

					ClsGlobal.gStatus = "clsDBPP.FilldsPPT Fill Favorites"

					Using DAFavorites As New SQLite.SQLiteDataAdapter("Select * FROM Favorites", ConPP)
						DAFavorites.SelectCommand.Transaction = DTrans
						DAFavorites.Fill(Me, "Favorites")
					End Using
				End If
			End If

			' Nested calls pass only DTrans, Recurse and True, so deeper levels fill pictures and
			' links but use the defaults for blnInitFav, blnDontFillPictures and blnFillThumbs.
			' IDs already in w are skipped, which stops cycles and repeats.
			If Recurse Then
				If Not InternalRecurse Then
					w = New Collection(Of Long)

				End If
				w.Add(ParentCategoryID)

				' Recursion needs the row, because the next level is found through its category
				' relation.
				If ParentCategoryRow Is Nothing Then
					Throw New ApplicationException("ParentCat is nothing on recurse!")
				End If

				For Each PCat As ParentCategoriesRow In ParentCategoryRow.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatParentCat_Cat()
					If Not w.Contains(PCat.CategoryID) Then

						FilldsPPT(PCat.CategoryID, PCat, DTrans, Recurse, True)

					End If
				Next
			End If
		Catch ex As Exception
			Throw New ApplicationException("clsDBPP.FilldsPPT Error!", ex)
		Finally
			If TransWasNothing Then
				ConPP.Close()

			End If

			_Initializing = False

		End Try

	End Sub

End Class
