' Opens a SQLite picture database into this typed DataSet and loads its tables, either completely
' or only the part that matches a search. OpenDatabase closes any earlier ConPP, tries the given
' file, then the default file beside the application, then connection strings typed by the user.
' On success it stores the connection in ConPP and calls FilldsPPT to build one data adapter per
' table. FilldsPPT and FilldsPPTSearch both need ConPP to be set first; they open it only if it is
' closed and close it again afterwards. Both raise _Initializing while they load and clear it in
' Finally.
Imports System.Data.SQLite
Imports System
Imports System.Data
Imports System.Linq
Imports System.Linq.Enumerable
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports LibBrabeTro

Partial Public Class dsPP
    Inherits Global.System.Data.DataSet

    Private r As System.Data.SQLite.SQLiteDataAdapter

    ''' <summary>
    ''' The SQLite function behind "X REGEXP 'pattern'", which SQLite calls as regexp('pattern', X).
    ''' Like LIKE, it ignores case. A NULL value matches nothing.
    ''' </summary>
    <SQLiteFunction(Name:="REGEXP", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Private Class RegExpFunction
        Inherits SQLiteFunction
        ''' <summary>
        ''' Gets the pattern in args(0) and the column value in args(1). For example, the pattern
        ''' '\bsea\b' against "Deep Sea" gives True, but against "Seaside" it gives False. Returning
        ''' DBNull instead of False makes SQLite treat the comparison as NULL, so WHERE drops the
        ''' row.
        ''' </summary>
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Return Text.RegularExpressions.Regex.IsMatch(CStr(args(1)), CStr(args(0)), Text.RegularExpressions.RegexOptions.IgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' Opens a PP-Database File
    ''' </summary>
    ''' <param name="FileName">Path to Database file</param>
    ''' <param name="DBPath">Will hold the path of where the database is located</param>
    ''' <returns>A SQLiteConnection to the Database File</returns>
    ''' <remarks>
    ''' When the connection could not be opened, it tries the default-pp File in the ApplicationFolder\PPSqlite.sqlite.
    ''' When opening this failes, it promts the user to insert a connectionstring
    ''' </remarks>
    Protected Function OpenDatabase(ByVal FileName As String, Optional ByRef DBPath As String = "") As SQLiteConnection
        ' Stays empty only for the first pass. After that it holds the default file's connection
        ' string or the text the user typed, and every later pass reuses it unchanged.
        Dim Connectionstring As String = ""

        ' Closes and drops the old connection first, so a failed open does not leave ConPP
        ' pointing at the previous database.
        If ConPP IsNot Nothing Then
            ConPP.Close()
            ConPP = Nothing
        End If

        ' Counts failed passes and picks the source for the next pass: 0 is the caller's file, 1
        ' and 2 are the default file, and 3 to 10 are typed strings. A failure while TryC is 10
        ' ends the loop with an exception, so there are at most eleven attempts.
        Dim TryC As Int32
        ' One connection object serves every pass. The Finally below closes it after each pass, so
        ' the next pass can assign a new connection string.
        Dim Con As New SQLiteConnection

        Do
            ' Runs at the start of every pass, so each attempt, including each retry, starts from
            ' empty tables.
            Me.SaveChanges(True, True, "", "")
            Me.Clear()
            Try
                If Connectionstring = "" Then
                    ' On the first pass this builds a plain Version 3 connection string around the
                    ' caller's FileName.
                    Con.ConnectionString = "Data Source=" & FileName & ";Version=3;"
                    Connectionstring = Con.ConnectionString
                Else
                    Con.ConnectionString = Connectionstring
                End If
                ClsGlobal.gStatus = "dsPP.OpenDatabase Open Connection " & Con.ConnectionString
                ' Every connection opened from now on gets the REGEXP function of the whole-word search.
                SQLiteFunction.RegisterFunction(GetType(RegExpFunction))
                Con.Open()
                ' A transaction is begun on the connection right after it opens, before it is
                ' stored in ConPP.
                Con.BeginTransaction()
                ConPP = Con
                ' TryC above 2 means the string came from the InputBox. Its Data Source, read
                ' through SQLiteConnectionStringBuilder, then replaces FileName.
                If TryC > 2 Then
                    FileName = New SQLiteConnectionStringBuilder(Con.ConnectionString).DataSource
                End If
                ' DBPath is ByRef, so the caller receives the folder. For example, a FileName of
                ' C:\db\pp.sqlite gives C:\db.
                DBPath = IO.Path.GetDirectoryName(FileName)
                _FileName = FileName
                ClsGlobal.gStatus = "Open Database succeed! Connection:" & Con.ConnectionString
                ' True means the adapters are only created here; no rows are loaded while opening.
                Me.FilldsPPT(True)

                Exit Do
            Catch ex As Exception
                ' A read-only error skips the message, the retries and the prompt, and goes
                ' straight to the caller.
                If TypeOf ex Is SQLiteException AndAlso CType(ex, SQLiteException).ErrorCode = SQLiteErrorCode.[ReadOnly] Then
                    Throw ex
                End If
                ' Shows the failing connection string and the full exception to the user before
                ' the next attempt.
                MsgBox(ClsGlobal.GetLang("ConnectFailed", "Could not open Connection ", "general") & Con.ConnectionString & vbCrLf & "Error " & ex.ToString)
                My.Application.Log.WriteException(ex)
                Console.WriteLine(ex.ToString)
                ' TryC has already counted ten failed passes at this point, so no further prompt
                ' is shown and the loop ends with an exception.
                If TryC >= 10 Then
                    Throw New ApplicationException("Could not open Database! File: " & FileName & " Connectionstring: " & Connectionstring, ex)
                Else
                    ' From here on FileName is the default file until a typed connection string
                    ' opens, whose data source then names DBPath and _FileName.
                    FileName = IO.Path.Combine(My.Application.Info.DirectoryPath, "PPSqlite.sqlite")
                    ' The first two failures both select the default file. It is therefore tried
                    ' twice, on the passes with TryC equal to 1 and 2.
                    If TryC < 2 Then
                        Connectionstring = "Data Source=" & FileName & ";Version=3;"
                    End If
                    If TryC >= 2 Then
                        ' From the third failure on, the user is asked for a connection string.
                        ' The box is filled in with the last string tried, and its title shows the
                        ' try count.
                        Connectionstring = InputBox(ClsGlobal.GetLang("EnterConString", "Enter Connection String", "general"), "Connect Try " & CStr(TryC), Connectionstring)
                    End If
                    TryC += 1
                    ' And binds tighter than Or, so this reads (TryC > 1 And string not empty) Or
                    ' TryC <= 1. For example, TryC = 1 always retries. TryC = 3 with an empty
                    ' answer, which is what cancelling the InputBox returns, falls through to the
                    ' Throw.
                    If TryC > 1 And Connectionstring <> "" Or TryC <= 1 Then
                        Continue Do
                    End If
                    ' Reached only when the user returned an empty connection string from the
                    ' prompt.
                    Throw New ApplicationException("Could not open Database! File: " & FileName & " Connectionstring: " & Connectionstring, ex)
                End If
            Finally
                If Con IsNot Nothing Then
                    If Con.State <> ConnectionState.Closed Then Con.Close()
                End If
            End Try
        Loop
        ' Only reached through Exit Do after a successful pass, so Con is the connection that was
        ' also stored in ConPP.
        Return Con
    End Function

    ''' <summary>
    ''' Creates the data adapters of all tables and, unless blnCreateAdaptersOnly is set, fills the tables
    ''' </summary>
    Public Sub FilldsPPT(Optional ByVal blnCreateAdaptersOnly As Boolean = False)

        Dim e As Exception
        Dim blnConnectionWasClosed As Boolean
        ' Stays True for the whole load. The Finally resets it, including when an error occurs.
        _Initializing = True
        Try
            Me.DataSetName = "dsPP"
            ' Creating adapters needs no open connection, so the connection is opened only when
            ' rows are to be filled.
            If blnCreateAdaptersOnly = False Then
                If ConPP.State = ConnectionState.Closed Then
                    Me.ConPP.Open()
                    ' Records that this method opened the connection, so the Finally restores the
                    ' closed state without closing a connection the caller had open.
                    blnConnectionWasClosed = True
                End If
            End If
            ' Each adapter is created only while its field is Nothing. Later calls reuse the
            ' adapter and the select command built the first time.
            If _daPics Is Nothing Then
                Me._daPics = New SQLiteDataAdapter("Select * FROM Pictures", Me.ConPP)
            End If
            If blnCreateAdaptersOnly = False Then
                ' Tables are filled parents first: Pictures and Categories come before the link
                ' tables and Thumbs. The link rows therefore find their parent rows when they are
                ' added.
                Me._daPics.Fill(Me, "Pictures")
            End If
            If _daCat Is Nothing Then
                ' Loads only the categories whose ID appears as a CategoryID in ParentCategories.
                Me._daCat = New SQLiteDataAdapter("Select * FROM Categories Where ID IN (Select CategoryID FROM ParentCategories)", Me.ConPP)
            End If
            If blnCreateAdaptersOnly = False Then
                Me._daCat.Fill(Me, "Categories")
            End If
            If _daCatOPics Is Nothing Then
                ' Keeps only link rows whose picture and category both exist, so the related rows
                ' can be found in the DataSet.
                Me._daCatOPics = New SQLiteDataAdapter("Select * FROM CategoriesOfPictures WHERE PictureID IN (Select ID FROM Pictures)  AND CategoryID IN (Select ID FROM Categories)", Me.ConPP)
            End If
            If blnCreateAdaptersOnly = False Then
                Me._daCatOPics.Fill(Me, "CategoriesOfPictures")
            End If
            If _daParentCat Is Nothing Then
                ' Both ends of a parent link must name an existing category. Links to missing
                ' categories are not loaded.
                Me._daParentCat = New SQLiteDataAdapter("Select * FROM ParentCategories WHERE CategoryID in (Select ID FROM Categories) AND ParentCategoryID IN (Select ID FROM Categories)", Me.ConPP)
            End If
            If blnCreateAdaptersOnly = False Then
                Me._daParentCat.Fill(Me, "ParentCategories")
            End If
            If _daThumbs Is Nothing Then
                ' Loads only the thumbs that belong to a picture that exists.
                Me._daThumbs = New SQLiteDataAdapter("Select * FROM Thumbs WHERE PictureID IN (Select ID FROM Pictures)", Me.ConPP)
            End If
            If blnCreateAdaptersOnly = False Then
                Me._daThumbs.Fill(Me, "Thumbs")
            End If
            If _daFavFolder Is Nothing Then
                Me._daFavFolder = New SQLiteDataAdapter("Select * FROM FavFolder", Me.ConPP)
            End If
            If blnCreateAdaptersOnly = False Then
                Me._daFavFolder.Fill(Me, "FavFolder")
            End If
            If _daFav Is Nothing Then
                Me._daFav = New SQLiteDataAdapter("Select * FROM Favorites", Me.ConPP)

            End If
            If blnCreateAdaptersOnly = False Then
                Me._daFav.Fill(Me, "Favorites")
            End If

        Catch ex As Exception
            ' The error is passed to ClsErrorHandling.HandleError and not rethrown. The caller
            ' gets no exception and may be left with partly filled tables.
            e = ex
            ClsErrorHandling.HandleError(e, "dsPP.FillDSPPT")
        Finally
            ' Closes the connection only if it was opened above.
            If blnConnectionWasClosed Then
                Me.ConPP.Close()
            End If
            _Initializing = False
        End Try
    End Sub

    ''' <summary>
    ''' Clears the tables and loads all Pictures matching the given search criteria. Also the Categories of these pictures and the thumbs of these pictures are loaded.
    ''' Parentcategories of the categories will be loaded. No other Thumbs, Categories or ParentCategories will be loaded
    ''' </summary>
    Public Function FilldsPPTSearch(Category As String, Name As String, Comment As String, description As String, _
                          Optional ByVal dtCreatedFrom As Date = #12:00:00 AM#, _
                          Optional ByVal dtCreatedTO As Date = #12:00:00 AM#, _
                          Optional ByVal dtModifiedFrom As Date = #12:00:00 AM#, _
                          Optional ByVal dtModifiedTo As Date = #12:00:00 AM#, _
                          Optional ByVal dtCompare As Date = #12:00:00 AM#, _
                          Optional ByVal blnDontFillThumbs As Boolean = False, _
                          Optional ByVal blnWholeWord As Boolean = False, _
                          Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing) As dsPP.PicturesDataTable
        Dim s As String
        Dim blnHasFirst As Boolean = False

        Dim where As String
        Dim blnConWasClosed As Boolean
        ' Used only in the status text set below.
        Dim strMethod As String = "clsDBPP.FilldsPPTByPictureID"
        Dim query As String = ""
        ClsGlobal.gStatus = strMethod & " Start"
        ' A Date parameter left at #12:00:00 AM# means the caller gave no value. An omitted
        ' dtCompare therefore becomes the current time.
        If DateTime.Compare(dtCompare, #12:00:00 AM#) = 0 Then
            dtCompare = Now()
        End If
        _Initializing = True
        Try
            With Me
                ' Clears child tables before their parents: Thumbs, links and Favorites before
                ' Pictures, and ParentCategories before Categories. Favorites is cleared but not
                ' refilled by this search.
                .Thumbs.Clear()
                .CategoriesOfPictures.Clear()
                .Favorites.Clear()
                .Pictures.Clear()
                .ParentCategories.Clear()
                .Categories.Clear()
            End With

            ' The category criterion selects pictures linked to at least one category whose Name
            ' matches. An empty or Nothing Category adds no condition.
            If Not String.IsNullOrEmpty(Category) Then
                If blnWholeWord Then
                    ' Whole-word mode wraps the text in \b word boundaries for the REGEXP function
                    ' above. For example, "sea" matches a category named "Sea View" but not one
                    ' named "Seaside", in any letter case.
                    where = "ID in (Select PictureID FROM CategoriesOfPictures WHERE CategoryID IN (Select ID FROM Categories WHERE " & _
                            "(Name REGEXP '\b" & clsTools.MakeFitForQuery(Category, True) & "\b'))) "
                Else
                    ' MakeFitForQueryWCP supplies the whole LIKE operand here, so no quotes or %
                    ' signs are added around it.
                    where = "ID in (Select PictureID FROM CategoriesOfPictures WHERE CategoryID IN (Select ID FROM Categories WHERE " & _
                            "(Name LIKE " & clsTools.MakeFitForQueryWCP(Category) & "))) "
                End If
            Else
                where = ""
            End If

            Dim wPicName As String
            If Not String.IsNullOrEmpty(Name) Then
                If blnWholeWord Then
                    wPicName = "Name REGEXP '\b" & clsTools.MakeFitForQuery(Name, True) & "\b'"
                Else
                    ' Without whole-word mode, the text may appear anywhere in the name, because
                    ' it is wrapped in % on both sides.
                    wPicName = "Name LIKE '%" & clsTools.MakeFitForQuery(Name, True) & "%'"
                End If
            Else
                wPicName = ""
            End If
            Dim wPicDescr As String
            If Not String.IsNullOrEmpty(description) Then

                If blnWholeWord Then
                    wPicDescr = "Description REGEXP '\b" & clsTools.MakeFitForQuery(description, True) & "\b'"
                Else
                    wPicDescr = "Description LIKE '%" & clsTools.MakeFitForQuery(description, True) & "%'"
                End If
            Else
                wPicDescr = ""
            End If
            Dim wPicComment As String
            If Not String.IsNullOrEmpty(Comment) Then

                If blnWholeWord Then
                    wPicComment = "Comment REGEXP '\b" & clsTools.MakeFitForQuery(Comment, True) & "\b'"
                Else
                    wPicComment = "Comment LIKE '%" & clsTools.MakeFitForQuery(Comment, True) & "%'"
                End If
            Else
                wPicComment = ""
            End If
            Dim wDateCreated As String
            ' A created-date range is applied only when both ends are given, that is, when neither
            ' is #12:00:00 AM#.
            If Not dtCreatedFrom = #12:00:00 AM# AndAlso Not dtCreatedTO = #12:00:00 AM# Then
                ' The range is dropped when both ends equal dtCompare. For example, a caller
                ' passing the same value as From, To and dtCompare gets no date condition.
                If dtCreatedFrom <> dtCompare OrElse dtCreatedTO <> dtCompare Then
                    ' Positional ? placeholders are bound by the order in which parameters are
                    ' added, not by their names.
                    wDateCreated = "DateCreated >= ? AND DateCreated <= ?"
                Else
                    wDateCreated = ""
                End If
            Else
                wDateCreated = ""
            End If
            Dim wDateLastChange As String
            ' The rules for the last-change range are the same as for the created range.
            If Not dtModifiedFrom = #12:00:00 AM# AndAlso Not dtModifiedTo = #12:00:00 AM# Then
                If dtModifiedFrom <> dtCompare OrElse dtModifiedTo <> dtCompare Then
                    wDateLastChange = "DateLastChange >= ? AND DateLastChange <= ?"
                Else
                    wDateLastChange = ""
                End If
            Else
                wDateLastChange = ""
            End If
            DataSetName = "dsPP"

            ' The connection is opened only if it is closed, and the Finally closes it again only
            ' in that case.
            If ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                blnConWasClosed = True
            End If

            ' Without any criterion, query is 1=1 and every picture matches.
            s = "Select * FROM Pictures WHERE "
            ' The criteria are joined with AND in a fixed order: comment, description, name,
            ' category, created range, last-change range. blnHasFirst decides whether an AND
            ' separator is needed before the next part.
            If Not String.IsNullOrEmpty(wPicComment) Then
                query = query & wPicComment
                blnHasFirst = True
            End If
            If Not String.IsNullOrEmpty(wPicDescr) Then
                If blnHasFirst Then
                    query = query & " AND "
                End If
                query = query & wPicDescr
                blnHasFirst = True
            End If
            If Not String.IsNullOrEmpty(wPicName) Then
                If blnHasFirst Then
                    query = query & " AND "
                End If
                query = query & wPicName
                blnHasFirst = True
            End If
            If Not String.IsNullOrEmpty(where) Then
                If blnHasFirst Then
                    query = query & " AND "
                End If
                query = query & where
                blnHasFirst = True
            End If
            ' The two date conditions come last, so all ? placeholders appear in the same order as
            ' the parameters added to each command.
            If Not String.IsNullOrEmpty(wDateCreated) Then
                If blnHasFirst Then
                    query = query & " AND "
                End If
                query = query & wDateCreated
                blnHasFirst = True
            End If
            If Not String.IsNullOrEmpty(wDateLastChange) Then
                If blnHasFirst Then
                    query = query & " AND "
                End If
                query = query & wDateLastChange
                blnHasFirst = True
            End If
            If Not blnHasFirst Then query = "1=1"

            ' Every command uses DTrans when it is given; Nothing leaves the command without a
            ' transaction.
            Using DtCommand As New SQLiteCommand(s & query, ConPP)
                DtCommand.Transaction = DTrans
                If Not String.IsNullOrEmpty(wDateCreated) Then
                    ' The created-range pair is added before the last-change pair, matching their
                    ' order in query. The size 8 and the source column do not affect positional
                    ' binding.
                    DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedFrom", DbType.Date, 8, ParameterDirection.Input _
                                                     , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                    DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedTo", DbType.Date, 8, ParameterDirection.Input _
                                                     , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedTO))
                End If
                If Not String.IsNullOrEmpty(wDateLastChange) Then
                    DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedFrom", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                    DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedTo", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                End If
                Using DaPics As New SQLiteDataAdapter(DtCommand)

                    ' Pictures is filled first, so the rows loaded afterwards find their parent
                    ' pictures already present.
                    DaPics.Fill(Me, "Pictures")
                End Using
            End Using

            ' Loads the categories assigned to matching pictures plus the direct parents of those
            ' categories. Only one level of parents is loaded. The query text appears twice here,
            ' so its placeholders occur twice.
            s = "Select * FROM Categories WHERE ID IN (Select CategoryID FROM CategoriesOfPictures WHERE PictureID IN (SELECT ID FROM Pictures WHERE " & query & _
                ")) OR ID IN (Select ParentCategoryID FROM ParentCategories  WHERE CategoryID IN (SELECT CategoryID FROM CategoriesOfPictures WHERE PictureID IN (SELECT ID FROM Pictures WHERE " & query & ")))"

            Using DtCommand As New SQLiteCommand(s, ConPP)
                DtCommand.Transaction = DTrans
                If Not String.IsNullOrEmpty(wDateCreated) Then
                    DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedFrom", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                    DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedTo", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedTO))
                End If
                If Not String.IsNullOrEmpty(wDateLastChange) Then
                    DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedFrom", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                    DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedTo", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                End If
                ' The second copy of query needs a second set of date values. They are added after
                ' the first set, in the same created-then-modified order.
                If Not String.IsNullOrEmpty(wDateCreated) Then
                    DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedFrom2", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                    DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedTo2", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedTO))
                End If
                If Not String.IsNullOrEmpty(wDateLastChange) Then
                    DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedFrom2", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                    DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedTo2", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                End If
                Using DaCAt As New SQLiteDataAdapter(DtCommand)
                    DaCAt.Fill(Me, "Categories")
                End Using
            End Using
            ' Loads only the links whose picture matches the search.
            s = "Select * FROM CategoriesOfPictures WHERE PictureID IN (SELECT ID FROM Pictures WHERE " & query & ")"
            Using DtCommand As New SQLiteCommand(s, ConPP)
                DtCommand.Transaction = DTrans


                If Not String.IsNullOrEmpty(wDateCreated) Then
                    DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedFrom", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                    DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedTo", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedTO))
                End If
                If Not String.IsNullOrEmpty(wDateLastChange) Then
                    DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedFrom", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                    DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedTo", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                End If
                Using DaCatPP As New SQLiteDataAdapter(DtCommand)
                    Try

                        ' Categories were filled first, so each link should find its category. A
                        ' link that breaks a constraint raises ConstraintException, which is
                        ' handled below.
                        DaCatPP.Fill(Me, "CategoriesOfPictures")
                    Catch ece As ConstraintException

                        ' Rows without a parent picture or category are marked Deleted rather than
                        ' removed from the table at once.
                        For Each CatOPic As dsPP.CategoriesOfPicturesRow In Me.CategoriesOfPictures

                            If CatOPic.CategoriesRow Is Nothing OrElse CatOPic.PicturesRow Is Nothing Then
                                CatOPic.Delete()
                            End If
                        Next
                        ' After the cleanup, the same transaction is passed on to the duplicate
                        ' cleanup and the table update, and constraint checking is then switched
                        ' back on.
                        Me.DeleteDoubleEntriesFromCatOPics(DTrans)
                        Me.UpdateDTCatOPics(DTrans, CType(Nothing, CategoriesOfPicturesRow()), True)
                        Me.EnforceConstraints = True

                    End Try
                End Using
            End Using
            ' Loads the parent links of the directly assigned categories only. This matches the
            ' one parent level loaded into Categories.
            s = "Select * FROM ParentCategories  WHERE CategoryID IN (SELECT CategoryID FROM CategoriesOfPictures WHERE PictureID IN (SELECT ID FROM Pictures WHERE " & query & "))"
            Using DtCommand As New SQLiteCommand(s, ConPP)
                DtCommand.Transaction = DTrans
                If Not String.IsNullOrEmpty(wDateCreated) Then
                    DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedFrom", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                    DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedTo", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedTO))
                End If
                If Not String.IsNullOrEmpty(wDateLastChange) Then
                    DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedFrom", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                    DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedTo", DbType.Date, 8, ParameterDirection.Input _
                                                             , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                End If
                Using da As New SQLiteDataAdapter(DtCommand)
                    Try
                        da.Fill(Me, "ParentCategories")


                    Catch ex As Exception
                        ' A failure here is reported and swallowed, so loading still goes on to
                        ' the thumbs.
                        ClsErrorHandling.HandleError(ex, "")
                    End Try
                End Using
            End Using

            ' Callers that do not need thumbs can skip this query by passing blnDontFillThumbs.
            If Not blnDontFillThumbs Then
                s = "Select * FROM Thumbs where PictureID IN (SELECT ID FROM Pictures WHERE " & query & ")"
                Using DtCommand As New SQLiteCommand(s, ConPP)
                    DtCommand.Transaction = DTrans
                    If Not String.IsNullOrEmpty(wDateCreated) Then
                        DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedFrom", DbType.Date, 8, ParameterDirection.Input _
                                                                 , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedFrom))
                        DtCommand.Parameters.Add(New SQLiteParameter("dtCreatedTo", DbType.Date, 8, ParameterDirection.Input _
                                                                 , False, CType(0, Byte), CType(0, Byte), "DateCreated", DataRowVersion.Current, dtCreatedTO))
                    End If
                    If Not String.IsNullOrEmpty(wDateLastChange) Then
                        DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedFrom", DbType.Date, 8, ParameterDirection.Input _
                                                                 , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedFrom))
                        DtCommand.Parameters.Add(New SQLiteParameter("dtModifiedTo", DbType.Date, 8, ParameterDirection.Input _
                                                                 , False, CType(0, Byte), CType(0, Byte), "DateLastChange", DataRowVersion.Current, dtModifiedTo))
                    End If
                    Using DaThumbs As New SQLiteDataAdapter(DtCommand)
                        DaThumbs.Fill(Me, "Thumbs")
                    End Using
                End Using
            End If

        Catch ex As Exception
            ' Any other error is reported and not rethrown. The method still returns whatever was
            ' loaded before the failure.
            ClsErrorHandling.HandleError(ex, "dsPP.FillDSPPTByPictureID")

        Finally
            If blnConWasClosed Then
                Me.ConPP.Close()
            End If
            _Initializing = False
        End Try
        ' Returns this DataSet's own Pictures table, which holds exactly the pictures loaded by
        ' this search.
        Return Me.Pictures
    End Function


End Class
