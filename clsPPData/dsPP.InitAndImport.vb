' Builds and manages a typed DataSet of pictures, categories, category links, thumbnails and
' favorite folders, and copies one such dataset's content into another. InitClass creates the
' seven tables, wires cascading foreign keys and the matching navigation relations, and
' GetTypedDataSetSchema publishes the schema to an XmlSchemaSet. ImportDatabase is the entry point
' for copying: it loads the source dataset, makes sure root rows exist, then runs ImportFavorites
' over the favorite folder tree and ImportCategories over the category tree. ImportCategories
' recurses once per child category, each with its own transaction on the target connection, and
' clears the picture tables of both datasets after every commit. The import shares state through
' blnDontUpdate, the global cancel flag gBLNEsc, the global progress bar and the two datasets'
' ConPP connections.
Option Strict Off
Option Explicit On

Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling

'''<summary>
'''Represents a strongly typed in-memory cache of data.
'''</summary>
Partial Public Class dsPP
    Inherits Global.System.Data.DataSet

#Region "Defines"
#End Region

#Region " Variables "

#End Region

    ''' <summary>
    ''' Tables must be added before the constraints, because each constraint refers to their
    ''' columns. Every foreign key is added to its child table and cascades deletes and updates.
    ''' Deleting a Categories row therefore also removes its CategoriesOfPictures and
    ''' ParentCategories rows in memory. AcceptRejectRule.None keeps AcceptChanges and RejectChanges
    ''' on a parent from spreading to child rows.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Private Sub InitClass()
        Me.DataSetName = "dsPP"
        Me.Prefix = ""
        Me.EnforceConstraints = true
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
        Me.tablePictures = New PicturesDataTable()
        MyBase.Tables.Add(Me.tablePictures)
        Me.tableCategoriesOfPictures = New CategoriesOfPicturesDataTable()
        MyBase.Tables.Add(Me.tableCategoriesOfPictures)
        Me.tableCategories = New CategoriesDataTable()
        MyBase.Tables.Add(Me.tableCategories)
        Me.tableParentCategories = New ParentCategoriesDataTable()
        MyBase.Tables.Add(Me.tableParentCategories)
        Me.tableThumbs = New ThumbsDataTable()
        MyBase.Tables.Add(Me.tableThumbs)
        Me.tableFavFolder = New FavFolderDataTable()
        MyBase.Tables.Add(Me.tableFavFolder)
        Me.tableFavorites = New FavoritesDataTable()
        MyBase.Tables.Add(Me.tableFavorites)
        Dim fkc As Global.System.Data.ForeignKeyConstraint
        fkc = New Global.System.Data.ForeignKeyConstraint("Cat_CatOPics", New Global.System.Data.DataColumn() {Me.tableCategories.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCategoriesOfPictures.CategoryIDColumn})
        Me.tableCategoriesOfPictures.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("Pics_CatOPics", New Global.System.Data.DataColumn() {Me.tablePictures.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCategoriesOfPictures.PictureIDColumn})
        Me.tableCategoriesOfPictures.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        ' ParentCategories points at Categories twice, through ParentCategoryID and CategoryID, so
        ' each row is one link of the category hierarchy. A row can carry the same ID in both
        ' columns, and ImportCategories skips such self-links.
        fkc = New Global.System.Data.ForeignKeyConstraint("ParentCatParentCat_Cat", New Global.System.Data.DataColumn() {Me.tableCategories.IDColumn}, New Global.System.Data.DataColumn() {Me.tableParentCategories.ParentCategoryIDColumn})
        Me.tableParentCategories.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("ParentCatCat_Cat", New Global.System.Data.DataColumn() {Me.tableCategories.IDColumn}, New Global.System.Data.DataColumn() {Me.tableParentCategories.CategoryIDColumn})
        Me.tableParentCategories.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("Thumbs_Pictures", New Global.System.Data.DataColumn() {Me.tablePictures.IDColumn}, New Global.System.Data.DataColumn() {Me.tableThumbs.PictureIDColumn})
        Me.tableThumbs.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        ' FavFolder refers to itself through ParentID, so a cascading delete of a folder also
        ' removes every folder below it.
        fkc = New Global.System.Data.ForeignKeyConstraint("FavFolderID_ParentID", New Global.System.Data.DataColumn() {Me.tableFavFolder.IDColumn}, New Global.System.Data.DataColumn() {Me.tableFavFolder.ParentIDColumn})
        Me.tableFavFolder.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("Pics_Favorites", New Global.System.Data.DataColumn() {Me.tablePictures.IDColumn}, New Global.System.Data.DataColumn() {Me.tableFavorites.PictureIDColumn})
        Me.tableFavorites.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("FavFolder_Fav", New Global.System.Data.DataColumn() {Me.tableFavFolder.IDColumn}, New Global.System.Data.DataColumn() {Me.tableFavorites.FolderIDColumn})
        Me.tableFavorites.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        ' Relations are created with createConstraints False because foreign keys with the same
        ' names were already added above. They exist for the typed navigation accessors, such as
        ' GetFavoritesRows and CategoriesRowByParentCatCat_Cat, that the import code relies on.
        Me.relationCat_CatOPics = New Global.System.Data.DataRelation("Cat_CatOPics", New Global.System.Data.DataColumn() {Me.tableCategories.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCategoriesOfPictures.CategoryIDColumn}, false)
        Me.Relations.Add(Me.relationCat_CatOPics)
        Me.relationPics_CatOPics = New Global.System.Data.DataRelation("Pics_CatOPics", New Global.System.Data.DataColumn() {Me.tablePictures.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCategoriesOfPictures.PictureIDColumn}, false)
        Me.Relations.Add(Me.relationPics_CatOPics)
        Me.relationParentCatParentCat_Cat = New Global.System.Data.DataRelation("ParentCatParentCat_Cat", New Global.System.Data.DataColumn() {Me.tableCategories.IDColumn}, New Global.System.Data.DataColumn() {Me.tableParentCategories.ParentCategoryIDColumn}, false)
        Me.Relations.Add(Me.relationParentCatParentCat_Cat)
        Me.relationParentCatCat_Cat = New Global.System.Data.DataRelation("ParentCatCat_Cat", New Global.System.Data.DataColumn() {Me.tableCategories.IDColumn}, New Global.System.Data.DataColumn() {Me.tableParentCategories.CategoryIDColumn}, false)
        Me.Relations.Add(Me.relationParentCatCat_Cat)
        Me.relationThumbs_Pictures = New Global.System.Data.DataRelation("Thumbs_Pictures", New Global.System.Data.DataColumn() {Me.tablePictures.IDColumn}, New Global.System.Data.DataColumn() {Me.tableThumbs.PictureIDColumn}, false)
        Me.Relations.Add(Me.relationThumbs_Pictures)
        Me.relationFavFolderID_ParentID = New Global.System.Data.DataRelation("FavFolderID_ParentID", New Global.System.Data.DataColumn() {Me.tableFavFolder.IDColumn}, New Global.System.Data.DataColumn() {Me.tableFavFolder.ParentIDColumn}, false)
        Me.Relations.Add(Me.relationFavFolderID_ParentID)
        Me.relationPics_Favorites = New Global.System.Data.DataRelation("Pics_Favorites", New Global.System.Data.DataColumn() {Me.tablePictures.IDColumn}, New Global.System.Data.DataColumn() {Me.tableFavorites.PictureIDColumn}, false)
        Me.Relations.Add(Me.relationPics_Favorites)
        Me.relationFavFolder_Fav = New Global.System.Data.DataRelation("FavFolder_Fav", New Global.System.Data.DataColumn() {Me.tableFavFolder.IDColumn}, New Global.System.Data.DataColumn() {Me.tableFavorites.FolderIDColumn}, false)
        Me.Relations.Add(Me.relationFavFolder_Fav)
    End Sub
    
    ''' <summary>
    ''' Returning False follows the ShouldSerialize naming convention, so component serialization
    ''' never persists the table properties. The tables come from InitClass instead.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Private Function ShouldSerializePictures() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Private Function ShouldSerializeCategoriesOfPictures() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Private Function ShouldSerializeCategories() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Private Function ShouldSerializeParentCategories() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Private Function ShouldSerializeThumbs() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Private Function ShouldSerializeFavFolder() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Private Function ShouldSerializeFavorites() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As Global.System.ComponentModel.CollectionChangeEventArgs)
        ' Only removals trigger InitVars; added tables or relations are ignored here.
        If (e.Action = Global.System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars
        End If
    End Sub
    
    ''' <summary>
    ''' Returns a complex type holding a single xs:any in the dataset's namespace. The dataset
    ''' schema is added to xs unless an identical schema is already registered under the same target
    ''' namespace.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Shared Function GetTypedDataSetSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
        Dim ds As dsPP = New dsPP()
        Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
        Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
        Dim any As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
        type.Particle = sequence
        Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
            Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
            Try 
                Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                ' The local schema is written once; each registered candidate is serialized into
                ' s2 and compared with it.
                dsSchema.Write(s1)
                Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                Do While schemas.MoveNext
                    schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                    ' Truncating s2 before each candidate keeps bytes from an earlier, longer
                    ' schema out of the comparison.
                    s2.SetLength(0)
                    schema.Write(s2)
                    ' Streams of different length cannot match, so the byte loop runs only for
                    ' equal lengths.
                    If (s1.Length = s2.Length) Then
                        s1.Position = 0
                        s2.Position = 0
                        
                        ' Advances both streams while their bytes agree. Reaching the end of s1
                        ' means every byte matched and the schema is already present, so it is not
                        ' added twice.
                        Do While ((s1.Position <> s1.Length)  _
                                    AndAlso (s1.ReadByte = s2.ReadByte))
                            
                            
                        Loop
                        If (s1.Position = s1.Length) Then
                            Return type
                        End If
                    End If
                    
                Loop
            Finally
                ' Runs on every exit path, including the early Return of a matching schema.
                If (Not (s1) Is Nothing) Then
                    s1.Close
                End If
                If (Not (s2) Is Nothing) Then
                    s2.Close
                End If
            End Try
        End If
        xs.Add(dsSchema)
        Return type
    End Function

    '   custom section
#Region "Properties"
    ''' <summary>
    ''' Backed by _blnDontUpdate. The import code raises it while rows are being gathered, lowers it
    ''' before UpdateAll, and clears it again when ImportCategories exits.
    ''' </summary>
    Public Property blnDontUpdate() As Boolean
        Get
            Return _blnDontUpdate
        End Get
        Set(ByVal value As Boolean)
            _blnDontUpdate = value
        End Set
    End Property

#End Region

#Region "Connection_Disposing"
    '''<summary>disponse underlying class variables</summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The bitwise And tests the Open flag in the connection's State, and Option Strict Off
        ' lets the result act as a Boolean. The connection is closed before it is disposed.
        If ConPP IsNot Nothing Then
            If ConPP.State And ConnectionState.Open Then ConPP.Close()
            ConPP.Dispose()
        End If
        ' Each adapter is disposed and its field cleared, so a second Dispose call skips it.
        If _daCat IsNot Nothing Then
            _daCat.Dispose()
            _daCat = Nothing
        End If
        If _daCatOPics IsNot Nothing Then
            _daCatOPics.Dispose()
            _daCatOPics = Nothing
        End If
        If _daFav IsNot Nothing Then
            _daFav.Dispose()
            _daFav = Nothing
        End If
        If _daFavFolder IsNot Nothing Then
            _daFavFolder.Dispose()
            _daFavFolder = Nothing
        End If
        If _daParentCat IsNot Nothing Then
            _daParentCat.Dispose()
            _daParentCat = Nothing
        End If
        If _daPics IsNot Nothing Then
            _daPics.Dispose()
            _daPics = Nothing
        End If
        If _daThumbs IsNot Nothing Then
            _daThumbs.Dispose()
            _daThumbs = Nothing
        End If
        ' The base DataSet is disposed last, after the connection and adapters.
        MyBase.Dispose(disposing)
    End Sub
#End Region

    ''' <summary>
    ''' The dspp argument is the source and Me is the target. Source rows are read, and copies are
    ''' written into this dataset and its database.
    ''' </summary>
    Public Sub ImportDatabase(ByVal dspp As dsPP)
        '-1 Get All Data


        dspp.FilldsPPT(0, Nothing, Nothing, False, False, True, False, False)


        ' Loads the source's picture row with ID -1, which is then checked as the root picture.
        dspp.FilldsPPTBYPictureID(-1, False, Nothing)

        Dim drPicRoot As dsPP.PicturesRow
        ' Creates the source's root picture -1 if missing and writes it straight back through
        ' UpdateDTPictures.
        drPicRoot = dspp.Pictures.FindByID(-1)
        If drPicRoot Is Nothing Then
            drPicRoot = dspp.Pictures.AddPicturesRow(-1, "root", "root", "root", "root", Now, Now, 0, 0, 0, 0)
            dspp.UpdateDTPictures(drPicRoot, Nothing, True)

        End If
        Dim drFavFolderRoot As dsPP.FavFolderRow
        drFavFolderRoot = dspp.FavFolder.FindByID(-1)
        ' The root folder -1 ends up with ParentID -1, pointing at itself through
        ' FavFolderID_ParentID. Constraints are switched off while this self-reference is set,
        ' then the row is written back.
        If drFavFolderRoot Is Nothing Then
            dspp.EnforceConstraints = False
            drFavFolderRoot = dspp.FavFolder.AddFavFolderRow(-1, "root", Nothing)
            drFavFolderRoot.ParentID = -1
            dspp.EnforceConstraints = True
            dspp.UpdateDTFavFolder(Nothing, New dsPP.FavFolderRow() {drFavFolderRoot}, True)

        End If
        ' Category 0 is the root in both datasets: drRoot is in the source, drThisRoot in this
        ' dataset. Only a missing source root stops the import.
        Dim drRoot As dsPP.CategoriesRow = dspp.Categories.FindByID(0)

        Dim drThisRoot As dsPP.CategoriesRow = Categories.FindByID(0)

        If drRoot Is Nothing Then
            MessageBox.Show(GetLang("DatabaseEmpty", "Die Datenbank ist leer!", ClassName), "Database empty", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim drParentRoot As dsPP.ParentCategoriesRow
        ' Uses the root's first link row found through CategoryID, or creates a self-link
        ' root-to-root row when none exists. The same is then done for the target.
        Dim drChildCats() As dsPP.ParentCategoriesRow = drRoot.GetParentCategoriesRowsByParentCatCat_Cat
        If drChildCats.GetUpperBound(0) > -1 Then
            drParentRoot = drChildCats(0)
        Else
            drParentRoot = dspp.AddParentCategory(drRoot, drRoot, False, False, False, "", Nothing)
        End If

        Dim drThisParentRoot As dsPP.ParentCategoriesRow
        Dim drThisChildCats() As dsPP.ParentCategoriesRow = drThisRoot.GetParentCategoriesRowsByParentCatCat_Cat
        If drThisChildCats.GetUpperBound(0) > -1 Then
            drThisParentRoot = drThisChildCats(0)
        Else
            drThisParentRoot = AddParentCategory(drThisRoot, drThisRoot, False, False, False, "", Nothing)
        End If

        blnDontUpdate = True

        Dim drThisFavFolderRoot As dsPP.FavFolderRow
        Dim drFavFolderParentRoot As dsPP.FavFolderRow
        ' The source root folder comes from dspp and the target root from Me. Passing the target
        ' root as both the added parent and myRootParentFavFolder makes ImportFavorites attach the
        ' root's favorites directly to the target root, with no copied folder.
        drThisFavFolderRoot = dspp.FavFolder.FindByID(-1)
        drFavFolderParentRoot = FavFolder.FindByID(-1)
        ImportFavorites(drThisFavFolderRoot, drFavFolderParentRoot, drFavFolderParentRoot)

        ImportCategories(drParentRoot, drThisParentRoot, Nothing)
        ' Clears the cancel flag, so a cancel only stops the import that was running.
        gBLNEsc = False
    End Sub


    ''' <summary>
    ''' ParentFavFolder is a source folder, and addedParentFavFolderRow is the target folder that
    ''' receives its content. Recursive calls leave myRootParentFavFolder as Nothing.
    ''' </summary>
    Private Sub ImportFavorites(ByVal ParentFavFolder As dsPP.FavFolderRow, _
                                Optional ByVal addedParentFavFolderRow As dsPP.FavFolderRow = Nothing, _
                                Optional ByVal myRootParentFavFolder As dsPP.FavFolderRow = Nothing)

        Dim mFavFolder As dsPP.FavFolderRow
        ' A copy folder is created on every call except the first, where the added parent equals
        ' the root. If adding it raises a ConstraintException, the content goes into the parent
        ' that was passed in.
        If addedParentFavFolderRow IsNot myRootParentFavFolder OrElse addedParentFavFolderRow Is Nothing Then
            With ParentFavFolder
                Try
                    mFavFolder = FavFolder.AddFavFolderRow(Me.getNextMaxFavFolderID(Nothing), .Name, addedParentFavFolderRow)
                    addedParentFavFolderRow = mFavFolder
                Catch ex As ConstraintException
                End Try
            End With
        End If
        For Each MyFav As dsPP.FavoritesRow In ParentFavFolder.GetFavoritesRows()
            With MyFav
                Dim drPic As dsPP.PicturesRow
                Try
                    ' A favorite with a picture gets that picture copied through AddPicture; one
                    ' without a picture gets Nothing. A ConstraintException skips only that
                    ' favorite.
                    drPic = If(.PicturesRow IsNot Nothing, AddPicture(.PicturesRow.File, .PicturesRow.Comment, .PicturesRow.Description, .PicturesRow.Name, .PicturesRow.DateLastChange, .PicturesRow.DateCreated, .PicturesRow.Width, .PicturesRow.Height, .PicturesRow.Size, .PicturesRow.Flags, True, False, False, False, Nothing, Nothing, 0, False, False, Nothing), Nothing)
                    Favorites.AddFavoritesRow(addedParentFavFolderRow, getNextMaxFavID(Nothing), .File, drPic, .NodePath)
                Catch ex As ConstraintException
                    Continue For
                End Try
            End With
        Next

        ' The root folder is its own parent, so it appears among its own children. Skipping
        ' folders named "root" keeps the recursion from entering it again and looping forever.
        For Each MyFavFolder As dsPP.FavFolderRow In ParentFavFolder.GetFavFolderRows()
            If MyFavFolder.Name <> "root" Then
                ImportFavorites(MyFavFolder, addedParentFavFolderRow)
            End If
        Next
    End Sub
    ''' <summary>
    ''' drParentCat is a source link row, and drParentCatParent is the target link row under which
    ''' copies are placed. DTrans is ByRef, so a transaction created and disposed here is also seen
    ''' as Nothing by the caller.
    ''' </summary>
    Private Sub ImportCategories(ByVal drParentCat As dsPP.ParentCategoriesRow, ByVal drParentCatParent As dsPP.ParentCategoriesRow, Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing)

        ' The source dataset is reached through the row's table, not through a parameter.
        Dim dsSource As dsPP = drParentCat.Table.DataSet
        Dim blnCloseDS, blnCloseCon, blnCreateTransaction As Boolean
        Dim i As Integer
        gStatus = "clsDBPP.GetCategories Start"
        If drParentCat Is Nothing Then
            Throw New ApplicationException("ParentCat is nothing!")
        Else
            Dim drCat As dsPP.CategoriesRow
            drCat = drParentCat.CategoriesRowByParentCatCat_Cat
            Dim drChildCat As dsPP.CategoriesRow = Nothing
            Try

                ' Each connection is opened only if it is closed, and the flag set here makes the
                ' outer Finally close only the connections this call opened. blnCloseCon belongs
                ' to the source and blnCloseDS to the target.
                If dsSource.ConPP.State = ConnectionState.Closed Then
                    dsSource.ConPP.Open()
                    blnCloseCon = True
                End If
                If ConPP.State = ConnectionState.Closed Then
                    ConPP.Open()
                    blnCloseDS = True
                End If

                blnDontUpdate = True
                dsSource.FilldsPPT(drCat.ID, Nothing, Nothing, False, False, False, False, True)
                If gStatusProgressbar IsNot Nothing Then
                    ' Maximum is the number of child link rows; with three rows GetUpperBound
                    ' gives 2, so Maximum is 3. At this point i is still 0.
                    gStatusProgressbar.Maximum = drCat.GetParentCategoriesRowsByParentCatParentCat_Cat.GetUpperBound(0) + 1
                    gStatusProgressbar.Visible = True
                    gStatusProgressbar.Value = i
                End If

                For Each childParentCat As dsPP.ParentCategoriesRow In drCat.GetParentCategoriesRowsByParentCatParentCat_Cat
                    ' Skips the self-link whose CategoryID equals the current category. Copying it
                    ' would nest the category inside itself and recurse without end.
                    If childParentCat.CategoryID = drCat.ID Then Continue For
                    ' drParentCat now holds the child link, and the recursive call at the end of
                    ' the loop uses it as the new source parent.
                    drParentCat = childParentCat
                    dsSource.FilldsPPT(drParentCat.CategoriesRowByParentCatCat_Cat, Nothing, False, False, True)
                    Dim drNewParentCat As dsPP.ParentCategoriesRow = Nothing
                    Try
                        ' A transaction is started only when none was passed in. The Finally below
                        ' disposes it and resets DTrans, so each child category, and each
                        ' recursive call, commits on its own.
                        If DTrans Is Nothing Then
                            DTrans = ConPP.BeginTransaction()
                            blnCreateTransaction = True
                        End If

                        drChildCat = drParentCat.CategoriesRowByParentCatCat_Cat
                        
                        Dim newDrCat As dsPP.CategoriesRow
                        ' The copy is placed under the target parent's category and written in
                        ' DTrans. drNewParentCat goes in as Nothing and is passed on as the target
                        ' parent when this child's subtree is imported below.
                        newDrCat = AddCategory(drChildCat.Name, drParentCat.IsSlideShow, If(drParentCat.IsFolderNull, "", drParentCat.Folder), True, False, drParentCatParent.CategoriesRowByParentCatCat_Cat, drNewParentCat, DTrans)
                        SetStatusLabel(GetLang("LoadingCat", "Lade Karegorie", ClassName) & " " & drChildCat.Name)
                        i += 1

                        If gStatusProgressbar IsNot Nothing Then
                            gStatusProgressbar.Maximum = drCat.GetParentCategoriesRowsByParentCatParentCat_Cat.GetUpperBound(0) + 1
                            gStatusProgressbar.Visible = True
                        End If
                        ' The value is set only while it is below Maximum, so it never exceeds it.
                        If gStatusProgressbar IsNot Nothing AndAlso i < gStatusProgressbar.Maximum Then gStatusProgressbar.Value = i
                        ' Every picture linked to the child category is copied into the new
                        ' category, together with all of its thumbnails, inside the same
                        ' transaction.
                        For Each PicCat As dsPP.CategoriesOfPicturesRow In drParentCat.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows
                            With PicCat.PicturesRow
                                Dim newDR As dsPP.PicturesRow
                                newDR = AddPicture(.File, .Comment, .Description, .Name, .DateLastChange, .DateCreated, .Width, .Height, .Size, .Flags, True, False, False, False, newDrCat, Nothing, 0, False, False, DTrans)
                                For Each DrThumb As dsPP.ThumbsRow In .GetThumbsRowsAndFill()
                                    AddThumb(newDR, DrThumb.Thumb, False, False, False, DTrans)
                                Next
                            End With

                        Next PicCat

                        ' The flag is lowered before UpdateAll so the pending target rows can be
                        ' written. The commit happens only when this call created the transaction.
                        blnDontUpdate = False
                        UpdateAll(DTrans)
                        If blnCreateTransaction Then DTrans.Commit()

                        ' Picture data is dropped after each committed child, so memory holds one
                        ' category's pictures at a time. Child tables are cleared before Pictures,
                        ' so no row is left pointing at a removed picture. Categories and
                        ' ParentCategories stay, because the recursion still needs them.
                        With Me
                            .Thumbs.Clear()
                            .CategoriesOfPictures.Clear()
                            .Favorites.Clear()
                            .Pictures.Clear()
                        End With

                        With dsSource
                            .Thumbs.Clear()
                            .CategoriesOfPictures.Clear()
                            .Favorites.Clear()
                            .Pictures.Clear()
                        End With

                        If gBLNEsc Then Exit For
                    Catch ex As Exception
                        If DTrans IsNot Nothing Then DTrans.Rollback()
                        HandleError(ex, "clsDBPP.GetCategories")
                        ' The rows gathered for this child were not written, so they are dropped
                        ' and its subtree is skipped.
                        Me.RejectChanges()
                        Continue For
                    Finally
                        ' Only a transaction created in this iteration is disposed and reset, so a
                        ' transaction passed in by the caller stays open.
                        If blnCreateTransaction AndAlso DTrans IsNot Nothing Then DTrans.Dispose() : DTrans = Nothing
                    End Try

                    ' Recurses into the child's subtree unless the child is the current category
                    ' itself.
                    If drChildCat.ID <> drCat.ID Then
                        ImportCategories(drParentCat, drNewParentCat, DTrans)
                    End If

                    If gBLNEsc Then Exit For
                Next
                ' Hides the progress bar only when the loop finishes normally or is cancelled.
                If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False
                Exit Sub
            Catch ex As Exception
                ' Errors outside a child's own transaction, such as failing to open a connection,
                ' end the import at this level after rolling back any open transaction.
                If DTrans IsNot Nothing Then DTrans.Rollback()
                HandleError(ex, "clsDBPP.GetCategories")
                Exit Sub
            Finally
                ' Connections opened here are closed, and blnDontUpdate is cleared on every exit
                ' path.
                If blnCloseCon Then dsSource.ConPP.Close()
                If blnCloseDS Then ConPP.Close()
                blnDontUpdate = False
            End Try
        End If

    End Sub

#Region " Constructor "
    ''' <summary>
    ''' Runs the parameterless constructor first, then stores the tree and list view references. The
    ''' database is opened only if the file exists; otherwise an ApplicationException names the
    ''' missing file.
    ''' </summary>
    Sub New(ByVal FileName As String, ByRef DataTree As clsPPDataTreeview, ByRef DataListview As clsPictureDataListview)
        Me.New()
        _DataListview = DataListview
        _DataTree = DataTree
        If IO.File.Exists(FileName) Then
            OpenDatabase(FileName, "")
        Else
            Throw New ApplicationException("Database " & FileName & " not found!")
        End If
    End Sub

#End Region


#Region " Properties "
    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get
    End Property


#End Region



    ''' <returns>Filled drArray</returns>
    Public Function GetFavoritesOfFolder(ByVal FolderRow As dsPP.FavFolderRow) As dsPP.FavoritesRow()
        ' Builds a DataTable.Select filter. A Nothing folder matches favorites with a null
        ' FolderID, and folder ID 7 gives "FolderID = 7". The array is empty when no rows match.
        Dim mRows() As dsPP.FavoritesRow
        Dim sExpression As String = ""
        If FolderRow Is Nothing Then
            sExpression = "FolderID IS Null"
        Else
            sExpression = "FolderID = " & FolderRow.ID
        End If
        Try
            mRows = Favorites.Select(sExpression)
        Catch ex As Exception
            ' Any Select failure is rethrown as an ApplicationException whose message carries this
            ' method's name.
            Throw New ApplicationException("dsPP.GetFavoritesOfFolder: " & ex.Message, ex.InnerException)
        End Try
        Return mRows

    End Function
End Class
