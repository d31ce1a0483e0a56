' Defines part of a typed DataSet over a SQLite picture database and copies the content of another
' such dataset into this one. The dataset has seven tables: pictures, category links, categories,
' parent-category links, thumbnails, favourite folders and favourites, joined by cascading foreign
' keys. ImportDatabase is the entry point for the copy. It makes sure the source has its root
' picture, root favourite folder and root category link, then hands the root rows to
' ImportFavorites and ImportCategories, which walk the folder tree and the category tree
' recursively. During the walk, the blnDontUpdate flag, the global cancel flag gBLNEsc and both
' datasets' connections are shared state, and category data is written per child category inside a
' transaction. The constructor that takes a file name opens that database and throws if the file
' does not exist.
Option Strict On
Option Explicit On 
Imports System.IO
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.ClsMain
Imports System.Data.SQLite
Partial Public Class dsPP
	Inherits DataSet

#Region "Typed DataSet"
    ''' <summary>
    ''' Builds the schema in a fixed order: the seven tables first, then the foreign-key
    ''' constraints, then the relations, because constraints and relations need the column objects
    ''' of tables that already exist.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Sub InitClass()
        Me.DataSetName = "dsPP"
        Me.Prefix = ""
        ' Constraints are enforced from the start; ImportDatabase turns enforcement off only
        ' around adding the self-referencing root favourite folder.
        Me.EnforceConstraints = True
        Me.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        Me.tablePictures = New dsPP.PicturesDataTable()
        MyBase.Tables.Add(Me.tablePictures)
        Me.tableCategoriesOfPictures = New dsPP.CategoriesOfPicturesDataTable()
        MyBase.Tables.Add(Me.tableCategoriesOfPictures)
        Me.tableCategories = New dsPP.CategoriesDataTable()
        MyBase.Tables.Add(Me.tableCategories)
        Me.tableParentCategories = New dsPP.ParentCategoriesDataTable()
        MyBase.Tables.Add(Me.tableParentCategories)
        Me.tableThumbs = New dsPP.ThumbsDataTable()
        MyBase.Tables.Add(Me.tableThumbs)
        Me.tableFavFolder = New dsPP.FavFolderDataTable()
        MyBase.Tables.Add(Me.tableFavFolder)
        Me.tableFavorites = New dsPP.FavoritesDataTable()
        MyBase.Tables.Add(Me.tableFavorites)
        Dim fkc As System.Data.ForeignKeyConstraint
        ' Every foreign key cascades deletes and updates from parent to child rows, so deleting a
        ' category or picture row also removes its link, thumb and favourite rows in memory;
        ' AcceptRejectRule.None means AcceptChanges or RejectChanges on a parent does not ripple
        ' to its children.
        fkc = New System.Data.ForeignKeyConstraint("Cat_CatOPics", New System.Data.DataColumn() {Me.tableCategories.IDColumn}, New System.Data.DataColumn() {Me.tableCategoriesOfPictures.CategoryIDColumn})
        Me.tableCategoriesOfPictures.Constraints.Add(fkc)
        fkc.AcceptRejectRule = System.Data.AcceptRejectRule.None
        fkc.DeleteRule = System.Data.Rule.Cascade
        fkc.UpdateRule = System.Data.Rule.Cascade
        fkc = New System.Data.ForeignKeyConstraint("Pics_CatOPics", New System.Data.DataColumn() {Me.tablePictures.IDColumn}, New System.Data.DataColumn() {Me.tableCategoriesOfPictures.PictureIDColumn})
        Me.tableCategoriesOfPictures.Constraints.Add(fkc)
        fkc.AcceptRejectRule = System.Data.AcceptRejectRule.None
        fkc.DeleteRule = System.Data.Rule.Cascade
        fkc.UpdateRule = System.Data.Rule.Cascade
        fkc = New System.Data.ForeignKeyConstraint("ParentCatParentCat_Cat", New System.Data.DataColumn() {Me.tableCategories.IDColumn}, New System.Data.DataColumn() {Me.tableParentCategories.ParentCategoryIDColumn})
        Me.tableParentCategories.Constraints.Add(fkc)
        fkc.AcceptRejectRule = System.Data.AcceptRejectRule.None
        fkc.DeleteRule = System.Data.Rule.Cascade
        fkc.UpdateRule = System.Data.Rule.Cascade
        fkc = New System.Data.ForeignKeyConstraint("ParentCatCat_Cat", New System.Data.DataColumn() {Me.tableCategories.IDColumn}, New System.Data.DataColumn() {Me.tableParentCategories.CategoryIDColumn})
        Me.tableParentCategories.Constraints.Add(fkc)
        fkc.AcceptRejectRule = System.Data.AcceptRejectRule.None
        fkc.DeleteRule = System.Data.Rule.Cascade
        fkc.UpdateRule = System.Data.Rule.Cascade
        fkc = New System.Data.ForeignKeyConstraint("Thumbs_Pictures", New System.Data.DataColumn() {Me.tablePictures.IDColumn}, New System.Data.DataColumn() {Me.tableThumbs.PictureIDColumn})
        Me.tableThumbs.Constraints.Add(fkc)
        fkc.AcceptRejectRule = System.Data.AcceptRejectRule.None
        fkc.DeleteRule = System.Data.Rule.Cascade
        fkc.UpdateRule = System.Data.Rule.Cascade
        ' Self-reference inside FavFolder: ParentID must match an existing folder ID, which is why
        ' the root row created in ImportDatabase points to itself with ParentID -1.
        fkc = New System.Data.ForeignKeyConstraint("FavFolderID_ParentID", New System.Data.DataColumn() {Me.tableFavFolder.IDColumn}, New System.Data.DataColumn() {Me.tableFavFolder.ParentIDColumn})
        Me.tableFavFolder.Constraints.Add(fkc)
        fkc.AcceptRejectRule = System.Data.AcceptRejectRule.None
        fkc.DeleteRule = System.Data.Rule.Cascade
        fkc.UpdateRule = System.Data.Rule.Cascade
        fkc = New System.Data.ForeignKeyConstraint("Pics_Favorites", New System.Data.DataColumn() {Me.tablePictures.IDColumn}, New System.Data.DataColumn() {Me.tableFavorites.PictureIDColumn})
        Me.tableFavorites.Constraints.Add(fkc)
        fkc.AcceptRejectRule = System.Data.AcceptRejectRule.None
        fkc.DeleteRule = System.Data.Rule.Cascade
        fkc.UpdateRule = System.Data.Rule.Cascade
        fkc = New System.Data.ForeignKeyConstraint("FavFolder_Fav", New System.Data.DataColumn() {Me.tableFavFolder.IDColumn}, New System.Data.DataColumn() {Me.tableFavorites.FolderIDColumn})
        Me.tableFavorites.Constraints.Add(fkc)
        fkc.AcceptRejectRule = System.Data.AcceptRejectRule.None
        fkc.DeleteRule = System.Data.Rule.Cascade
        fkc.UpdateRule = System.Data.Rule.Cascade
        ' Relations are created with createConstraints False because the matching foreign keys
        ' were already added above; they give the typed rows their parent and child navigation
        ' such as GetFavoritesRows or PicturesRow.
        Me.relationCat_CatOPics = New System.Data.DataRelation("Cat_CatOPics", New System.Data.DataColumn() {Me.tableCategories.IDColumn}, New System.Data.DataColumn() {Me.tableCategoriesOfPictures.CategoryIDColumn}, False)
        Me.Relations.Add(Me.relationCat_CatOPics)
        Me.relationPics_CatOPics = New System.Data.DataRelation("Pics_CatOPics", New System.Data.DataColumn() {Me.tablePictures.IDColumn}, New System.Data.DataColumn() {Me.tableCategoriesOfPictures.PictureIDColumn}, False)
        Me.Relations.Add(Me.relationPics_CatOPics)
        Me.relationParentCatParentCat_Cat = New System.Data.DataRelation("ParentCatParentCat_Cat", New System.Data.DataColumn() {Me.tableCategories.IDColumn}, New System.Data.DataColumn() {Me.tableParentCategories.ParentCategoryIDColumn}, False)
        Me.Relations.Add(Me.relationParentCatParentCat_Cat)
        Me.relationParentCatCat_Cat = New System.Data.DataRelation("ParentCatCat_Cat", New System.Data.DataColumn() {Me.tableCategories.IDColumn}, New System.Data.DataColumn() {Me.tableParentCategories.CategoryIDColumn}, False)
        Me.Relations.Add(Me.relationParentCatCat_Cat)
        Me.relationThumbs_Pictures = New System.Data.DataRelation("Thumbs_Pictures", New System.Data.DataColumn() {Me.tablePictures.IDColumn}, New System.Data.DataColumn() {Me.tableThumbs.PictureIDColumn}, False)
        Me.Relations.Add(Me.relationThumbs_Pictures)
        Me.relationFavFolderID_ParentID = New System.Data.DataRelation("FavFolderID_ParentID", New System.Data.DataColumn() {Me.tableFavFolder.IDColumn}, New System.Data.DataColumn() {Me.tableFavFolder.ParentIDColumn}, False)
        Me.Relations.Add(Me.relationFavFolderID_ParentID)
        Me.relationPics_Favorites = New System.Data.DataRelation("Pics_Favorites", New System.Data.DataColumn() {Me.tablePictures.IDColumn}, New System.Data.DataColumn() {Me.tableFavorites.PictureIDColumn}, False)
        Me.Relations.Add(Me.relationPics_Favorites)
        Me.relationFavFolder_Fav = New System.Data.DataRelation("FavFolder_Fav", New System.Data.DataColumn() {Me.tableFavFolder.IDColumn}, New System.Data.DataColumn() {Me.tableFavorites.FolderIDColumn}, False)
        Me.Relations.Add(Me.relationFavFolder_Fav)
    End Sub

    ''' <summary>
    ''' Returning False tells property serialization to skip this table property; the same holds for
    ''' the six ShouldSerialize functions that follow.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Function ShouldSerializePictures() As Boolean
        Return False
    End Function

    <DebuggerNonUserCode()> _
    Private Function ShouldSerializeCategoriesOfPictures() As Boolean
        Return False
    End Function

    <DebuggerNonUserCode()> _
    Private Function ShouldSerializeCategories() As Boolean
        Return False
    End Function

    <DebuggerNonUserCode()> _
    Private Function ShouldSerializeParentCategories() As Boolean
        Return False
    End Function

    <DebuggerNonUserCode()> _
    Private Function ShouldSerializeThumbs() As Boolean
        Return False
    End Function

    <DebuggerNonUserCode()> _
    Private Function ShouldSerializeFavFolder() As Boolean
        Return False
    End Function

    <DebuggerNonUserCode()> _
    Private Function ShouldSerializeFavorites() As Boolean
        Return False
    End Function

    <DebuggerNonUserCode()> _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
        ' Only the removal of a table re-runs InitVars; additions and refreshes of the table
        ' collection are ignored.
        If e.Action = System.ComponentModel.CollectionChangeAction.Remove Then
            Me.InitVars()
        End If
    End Sub

    ''' <summary>
    ''' Returns a complex type holding an xs:any for this dataset's namespace and makes sure the
    ''' dataset schema is present in xs.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Shared Function GetTypedDataSetSchema(ByVal xs As System.Xml.Schema.XmlSchemaSet) As System.Xml.Schema.XmlSchemaComplexType
        Dim ds As dsPP = New dsPP()
        Dim schemaType As System.Xml.Schema.XmlSchemaComplexType = New System.Xml.Schema.XmlSchemaComplexType()
        Dim sequence As System.Xml.Schema.XmlSchemaSequence = New System.Xml.Schema.XmlSchemaSequence()
        Dim seqAny As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
        seqAny.Namespace = ds.Namespace
        sequence.Items.Add(seqAny)
        schemaType.Particle = sequence
        Dim dsSchema As System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable()
        ' When xs already holds a schema for the same target namespace, each such schema is
        ' written to a second stream and compared byte by byte with this one; a byte-identical
        ' match returns early without adding a duplicate.
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As System.IO.MemoryStream = New System.IO.MemoryStream()
            Dim s2 As System.IO.MemoryStream = New System.IO.MemoryStream()
            Try
                Dim schema As System.Xml.Schema.XmlSchema = Nothing
                dsSchema.Write(s1)
                Dim schemas As System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator()
                Do While schemas.MoveNext()
                    schema = CType(schemas.Current, System.Xml.Schema.XmlSchema)
                    s2.SetLength(0)
                    schema.Write(s2)
                    ' Lengths are compared first so schemas of different size are skipped without
                    ' reading; for equal lengths the loop stops at the first differing byte, and
                    ' reaching the end of s1 means every byte matched.
                    If s1.Length = s2.Length Then
                        s1.Position = 0
                        s2.Position = 0
                        Do While s1.Position <> s1.Length AndAlso s1.ReadByte() = s2.ReadByte()
                        Loop
                        If s1.Position = s1.Length Then
                            Return schemaType
                        End If
                    End If
                Loop
            Finally
                If s1 IsNot Nothing Then
                    s1.Close()
                End If
                If s2 IsNot Nothing Then
                    s2.Close()
                End If
            End Try
        End If
        ' Reached when the namespace is new or when no existing schema matched byte for byte, so
        ' the schema is added in both cases.
        xs.Add(dsSchema)
        Return schemaType
    End Function
#End Region

    ''' <summary>
    ''' Set True by the import code while rows are being copied, and set back to False just before
    ''' UpdateAll and at the end of ImportCategories.
    ''' </summary>
    Public Property blnDontUpdate() As Boolean
        Get
            Return _blnDontUpdate
        End Get
        Set(ByVal Value As Boolean)
            _blnDontUpdate = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only; the backing field is assigned elsewhere in the class, not through this property.
    ''' </summary>
    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get
    End Property

#Region "Protected Overrides Sub Dispose"
    ''' <summary>
    ''' Releases the connection and the seven data adapters before the base DataSet cleanup.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Me.ConPP IsNot Nothing Then
            ' ConnectionState is a flags enumeration, so the Open bit is tested with And rather
            ' than by plain equality.
            If (Me.ConPP.State And ConnectionState.Open) = ConnectionState.Open Then
                Me.ConPP.Close()
            End If
            Me.ConPP.Dispose()
        End If
        ' Each adapter is set to Nothing after disposal, so a second Dispose call skips it.
        If Me._daCat IsNot Nothing Then
            Me._daCat.Dispose()
            Me._daCat = Nothing
        End If
        If Me._daCatOPics IsNot Nothing Then
            Me._daCatOPics.Dispose()
            Me._daCatOPics = Nothing
        End If
        If Me._daFav IsNot Nothing Then
            Me._daFav.Dispose()
            Me._daFav = Nothing
        End If
        If Me._daFavFolder IsNot Nothing Then
            Me._daFavFolder.Dispose()
            Me._daFavFolder = Nothing
        End If
        If Me._daParentCat IsNot Nothing Then
            Me._daParentCat.Dispose()
            Me._daParentCat = Nothing
        End If
        If Me._daPics IsNot Nothing Then
            Me._daPics.Dispose()
            Me._daPics = Nothing
        End If
        If Me._daThumbs IsNot Nothing Then
            Me._daThumbs.Dispose()
            Me._daThumbs = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "PUBLIC MySub ImportDatabase(ByVal dspp As dsPP)"
    ''' <summary>
    ''' dspp is the source dataset and Me the target; the target must already hold category 0, since
    ''' its parent link is read below without a null check.
    ''' </summary>
    Public Sub ImportDatabase(ByVal dspp As dsPP)
        '*********************************************
        '*Add all objects and childobjects from dsPP
        '*********************************************
        '*check for pictureid = -1 and insert if not exists!
        Dim drMyRoundCat As dsPP.CategoriesRow = Nothing
        Dim drMyCat As dsPP.CategoriesRow = Nothing
        ' The second fill call loads by picture ID -1, so that FindByID(-1) can find a root
        ' picture that is already stored.
        dspp.FilldsPPT(0, Nothing, Nothing, False, False, True, False, False)
        dspp.FilldsPPTBYPictureID(-1, False, Nothing)
        Dim drMyPicture As dsPP.PicturesRow = dspp.Pictures.FindByID(-1)
        ' A missing root picture -1 is created and written to the source database at once through
        ' UpdateDTPictures.
        If drMyPicture Is Nothing Then
            drMyPicture = dspp.Pictures.AddPicturesRow(-1, "root", "root", "root", "root", Now, Now, 0, 0, 0, 0)
            dspp.UpdateDTPictures(drMyPicture, Nothing, True)
        End If
        Dim drMyFavorite As dsPP.FavFolderRow = dspp.FavFolder.FindByID(-1)
        If drMyFavorite Is Nothing Then
            ' Constraints are off because the row is first added with no parent and then made its
            ' own parent (ParentID -1); once enforcement is back on, the self-reference is valid
            ' because row -1 exists.
            dspp.EnforceConstraints = False
            drMyFavorite = dspp.FavFolder.AddFavFolderRow(-1, "root", Nothing)
            drMyFavorite.ParentID = -1
            dspp.EnforceConstraints = True
            dspp.UpdateDTFavFolder(Nothing, New dsPP.FavFolderRow() {drMyFavorite}, True)
        End If
        drMyRoundCat = dspp.Categories.FindByID(0)
        drMyCat = Me.Categories.FindByID(0)

        ' Category 0 is the root of the category tree; without it the source has nothing to
        ' import, so the user is told and the method stops.
        If drMyRoundCat Is Nothing Then
            MessageBox.Show(GetLang("DatabaseEmpty", "Die Datenbank ist leer!", ClassName), "Database empty", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The root's own link is the ParentCategories row whose CategoryID is 0; if the source or
        ' target has none, AddParentCategory links the root to itself, and ImportCategories starts
        ' its walk from that self-link.
        Dim drMyParentCat() As dsPP.ParentCategoriesRow = drMyRoundCat.GetParentCategoriesRowsByParentCatCat_Cat
        Dim drMyParent As dsPP.ParentCategoriesRow = Nothing
        If drMyParentCat.GetUpperBound(0) > -1 Then
            drMyParent = drMyParentCat(0)
        Else
            drMyParent = dspp.AddParentCategory(drMyRoundCat, drMyRoundCat, False, False, False, "", Nothing)
        End If
        Dim drMyParentCat1() As dsPP.ParentCategoriesRow = drMyCat.GetParentCategoriesRowsByParentCatCat_Cat
        Dim drMyParent1 As dsPP.ParentCategoriesRow = Nothing
        If drMyParentCat1.GetUpperBound(0) > -1 Then
            drMyParent1 = drMyParentCat1(0)
        Else
            drMyParent1 = Me.AddParentCategory(drMyCat, drMyCat, False, False, False, "", Nothing)
        End If
        ' The flag is set before both imports; ImportCategories resets it to False when it
        ' finishes.
        Me.blnDontUpdate = True
        Dim drMyFavorite1 As dsPP.FavFolderRow = dspp.FavFolder.FindByID(-1)
        Dim drMyFavorit As dsPP.FavFolderRow = Me.FavFolder.FindByID(-1)
        ' Passing the target root as both the added parent and the root tells ImportFavorites not
        ' to create a copy of the root folder, so the source root's favourites go straight into
        ' the target root.
        ImportFavorites(drMyFavorite1, drMyFavorit, drMyFavorit)
        Me.ImportCategories(drMyParent, drMyParent1, Nothing)
        ' Resets the cancel flag so that a cancellation during this import does not stop the next
        ' one.
        gBLNEsc = False
    End Sub
#End Region

#Region "Private Sub ImportFavorites(ByVal ParentFavFolder As dsPP.FavFolderRow, Optional ByVal addedParentFavFolderRow As dsPP.FavFolderRow = Nothing, Optional ByVal myRootParentFavFolder As dsPP.FavFolderRow = Nothing)"
    ''' <summary>
    ''' Copies one source favourite folder, its favourites and, recursively, its subfolders under
    ''' addedParentFavFolderRow in the target.
    ''' </summary>
    Private Sub ImportFavorites(ByVal ParentFavFolder As dsPP.FavFolderRow, _
    Optional ByVal addedParentFavFolderRow As dsPP.FavFolderRow = Nothing, _
    Optional ByVal myRootParentFavFolder As dsPP.FavFolderRow = Nothing)
        Dim drMyFavoriteOld As dsPP.FavFolderRow = Nothing
        Dim drMyFavorite As dsPP.FavFolderRow = Nothing
        ' Only the top-level call passes the same non-Nothing row for both optional arguments;
        ' recursive calls omit myRootParentFavFolder, so every subfolder gets a new target folder.
        If addedParentFavFolderRow Is myRootParentFavFolder AndAlso addedParentFavFolderRow IsNot Nothing Then
            'don´t create same folder again
        Else
            drMyFavoriteOld = ParentFavFolder
            Try
                ' The new ID comes from getNextMaxFavFolderID, the name is copied, and the parent
                ' is the folder created one level up; if the add throws ConstraintException,
                ' addedParentFavFolderRow keeps its old value and this folder's contents land in
                ' the parent.
                drMyFavorite = Me.FavFolder.AddFavFolderRow(Me.getNextMaxFavFolderID(Nothing), drMyFavoriteOld.Name, addedParentFavFolderRow)
                addedParentFavFolderRow = drMyFavorite
            Catch ex As ConstraintException
                'do not add root
            End Try
            drMyFavoriteOld = Nothing
        End If
        For Each drMyFavOld As dsPP.FavoritesRow In ParentFavFolder.GetFavoritesRows
            Dim drMyPicNew As dsPP.PicturesRow = Nothing
            Try
                Dim drMyPicOld As dsPP.PicturesRow = drMyFavOld.PicturesRow
                'image and thumb is importet in addcategory!
                If drMyPicOld IsNot Nothing Then
                    ' The picture row is copied into the target so the new favourite can point at
                    ' it; a favourite without a source picture gets Nothing as its picture.
                    drMyPicNew = Me.AddPicture(drMyPicOld.File, drMyPicOld.Comment, _
                    drMyPicOld.Description, drMyPicOld.Name, drMyPicOld.DateLastChange, drMyPicOld.DateCreated, _
                    drMyPicOld.Width, drMyPicOld.Height, drMyPicOld.Size, drMyPicOld.Flags, _
                    True, False, False, False, Nothing, Nothing, 0, False, False, Nothing)
                End If
                ' A ConstraintException from either add is swallowed, so one bad favourite skips
                ' only itself and the loop goes on.
                Me.Favorites.AddFavoritesRow(addedParentFavFolderRow, Me.getNextMaxFavID(Nothing), _
                 drMyFavOld.File, drMyPicNew, drMyFavOld.NodePath)
            Catch ex As ConstraintException
                'Do not add root()
            End Try
            drMyFavOld = Nothing
        Next
        ' The source root folder is its own child (its ParentID -1 equals its ID), so skipping
        ' folders named root stops endless recursion into it; any other folder named root is
        ' skipped as well.
        For Each drMyFavCatFolder As dsPP.FavFolderRow In ParentFavFolder.GetFavFolderRows
            If drMyFavCatFolder.Name <> "root" Then
                ' Recursion passes only two arguments, so myRootParentFavFolder is Nothing below
                ' the top level.
                ImportFavorites(drMyFavCatFolder, addedParentFavFolderRow)
            End If
        Next
    End Sub

#End Region

#Region "MySub GetCategories(ByVal drParentCat As dsPP.ParentCategoriesRow,ByRef DTrans As SQLiteTransaction=Nothing)"
    ''' <summary>
    ''' Walks the source category tree below drParentCat's category and recreates each child
    ''' category, with its pictures and thumbs, in this dataset under drParentCatParent's category,
    ''' committing each child separately.
    ''' </summary>
    Private Sub ImportCategories( _
     ByVal drParentCat As dsPP.ParentCategoriesRow, _
     ByVal drParentCatParent As dsPP.ParentCategoriesRow, _
     Optional ByRef DTrans As SQLiteTransaction = Nothing)
        ' The source dataset is taken from the row's table, so callers pass only rows and not the
        ' dataset itself.
        Dim dshelp As dsPP = DirectCast(drParentCat.Table.DataSet, dsPP)
        gStatus = "clsDBPP.GetCategories Start"
        Dim drMyCat As dsPP.CategoriesRow = Nothing
        If drParentCat Is Nothing Then Throw New ApplicationException("ParentCat is nothing!")
        Dim drCatFrom As dsPP.CategoriesRow = drParentCat.CategoriesRowByParentCatCat_Cat
        Dim ncount As Integer
        Dim drMyParentCat As dsPP.CategoriesRow = Nothing
        Dim deschecktrans As Boolean
        Dim schecktrans As Boolean
        Dim blnTransStarted As Boolean
        Try
            ' Each connection is opened only if it is closed, and the flags record which ones this
            ' call opened, so the Finally block closes only those and leaves a caller's open
            ' connection alone.
            If dshelp.ConPP.State = ConnectionState.Closed Then
                dshelp.ConPP.Open()
                schecktrans = True
            End If
            If ConPP.State = ConnectionState.Closed Then
                ConPP.Open()
                deschecktrans = True
            End If
            blnDontUpdate = True
            dshelp.FilldsPPT(drCatFrom.ID, Nothing, Nothing, False, False, False, False, True)
            If gStatusProgressbar IsNot Nothing Then
                ' Maximum is the count of child links, the upper bound plus one: for three
                ' children GetUpperBound(0) is 2, so Maximum is 3.
                gStatusProgressbar.Maximum = drCatFrom.GetParentCategoriesRowsByParentCatParentCat_Cat().GetUpperBound(0) + 1
                gStatusProgressbar.Visible = True
                gStatusProgressbar.Value = ncount
            End If
            ' The loop variable reuses the drParentCat parameter; from here on it is a link whose
            ' ParentCategoryID is drCatFrom's ID, and its CategoryID names the child category.
            For Each drParentCat In drCatFrom.GetParentCategoriesRowsByParentCatParentCat_Cat
                dshelp.FilldsPPT(drParentCat.CategoriesRowByParentCatCat_Cat, Nothing, False, False, True)
                Dim drMyParentCatNew As dsPP.ParentCategoriesRow = Nothing
                Try
                    ' A transaction is started only when the caller passed none; blnTransStarted
                    ' marks this call as its owner, so only this call commits and disposes it.
                    If DTrans Is Nothing Then
                        DTrans = Me.ConPP.BeginTransaction
                        blnTransStarted = True
                    End If
                    drMyParentCat = drParentCat.CategoriesRowByParentCatCat_Cat
                    ' The new category goes under the target category of drParentCatParent, a null
                    ' Folder becomes an empty string, and drMyParentCatNew is passed along and
                    ' later used by the recursive call below.
                    drMyCat = Me.AddCategory(drMyParentCat.Name, drParentCat.IsSlideShow, _
                    If(drParentCat.IsFolderNull, "", drParentCat.Folder), _
                    True, False, drParentCatParent.CategoriesRowByParentCatCat_Cat, _
                    drMyParentCatNew, DTrans)
                    SetStatusLabel(GetLang("LoadingCat", "Lade Karegorie", ClassName) & " " & drMyParentCat.Name)
                    ncount = ncount + 1
                    If gStatusProgressbar IsNot Nothing Then
                        gStatusProgressbar.Maximum = drCatFrom.GetParentCategoriesRowsByParentCatParentCat_Cat().GetUpperBound(0) + 1
                        gStatusProgressbar.Visible = True
                    End If
                    ' Value is set only while it stays below Maximum: with Maximum 3, counts 1 and
                    ' 2 are shown and the third is not.
                    If gStatusProgressbar IsNot Nothing AndAlso ncount < gStatusProgressbar.Maximum Then gStatusProgressbar.Value = ncount
                    Dim dr As dsPP.CategoriesOfPicturesRow = Nothing
                    Dim drMyPicture As dsPP.PicturesRow
                    ' Every picture linked to the source category is copied with the new category,
                    ' and its thumbnails are then copied onto the new picture, all within the same
                    ' transaction.
                    For Each dr In drMyParentCat.GetCategoriesOfPicturesRows
                        drMyPicture = dr.PicturesRow
                        Dim drMyPictureNew As dsPP.PicturesRow = Me.AddPicture(drMyPicture.File, drMyPicture.Comment, _
                        drMyPicture.Description, drMyPicture.Name, drMyPicture.DateLastChange, drMyPicture.DateCreated, _
                        drMyPicture.Width, drMyPicture.Height, drMyPicture.Size, drMyPicture.Flags, _
                        True, False, False, False, drMyCat, Nothing, 0, False, False, DTrans)
                        For Each drMyThumb As dsPP.ThumbsRow In drMyPicture.GetThumbsRowsAndFill
                            Me.AddThumb(drMyPictureNew, drMyThumb.Thumb, False, False, False, DTrans)
                        Next
                        drMyPicture = Nothing
                    Next
                    ' The flag is cleared before UpdateAll writes the rows collected for this
                    ' child category, ahead of the commit.
                    blnDontUpdate = False
                    Me.UpdateAll(DTrans)
                    If blnTransStarted Then
                        DTrans.Commit()
                    End If
                    ' gBLNEsc is the global cancel flag; checking it after the commit stops the
                    ' walk without losing the child just saved.
                    If gBLNEsc Then
                        Exit For
                    End If
                Catch ex As Exception
                    ' A failed child is rolled back and reported, and the loop goes on with the
                    ' next sibling.
                    If DTrans IsNot Nothing Then
                        DTrans.Rollback()
                    End If
                    clsErrorHandling.HandleError(ex, "clsDBPP.GetCategories")
                Finally
                    ' After each category, also a failed one, the picture, link, thumb and favourite
                    ' rows are dropped from both sets. Only category rows stay in memory for the next
                    ' iteration and the recursion.
                    With Me
                        .Thumbs.Clear()
                        .CategoriesOfPictures.Clear()
                        .Favorites.Clear()
                        .Pictures.Clear()
                    End With
                    With dshelp
                        .Thumbs.Clear()
                        .CategoriesOfPictures.Clear()
                        .Favorites.Clear()
                        .Pictures.Clear()
                    End With
                    ' Disposing and clearing an owned transaction makes the next sibling start a
                    ' fresh one; a transaction passed in by the caller is left to the caller.
                    If blnTransStarted AndAlso DTrans IsNot Nothing Then
                        DTrans.Dispose()
                        DTrans = Nothing
                    End If
                End Try
                ' The root links to itself, so drCatFrom can appear among its own children;
                ' skipping that case stops endless recursion, while other children are walked with
                ' their new target link as parent.
                If drMyParentCat.ID <> drCatFrom.ID Then
                    ImportCategories(drParentCat, drMyParentCatNew, DTrans)
                End If
                ' Checked again so that a cancel raised inside the recursion also ends this level.
                If gBLNEsc Then
                    Exit For
                End If
            Next
            If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False
        Catch ex As Exception
            ' Errors outside the per-child block, such as opening a connection or the first fill,
            ' end the walk for this level after a rollback.
            If DTrans IsNot Nothing Then
                DTrans.Rollback()
            End If
            clsErrorHandling.HandleError(ex, "clsDBPP.GetCategories")
        Finally
            If schecktrans Then
                dshelp.ConPP.Close()
            End If
            If deschecktrans Then
                Me.ConPP.Close()
            End If
            ' Reset even after an error, so the flag never stays True once the walk returns.
            blnDontUpdate = False
        End Try
    End Sub

#End Region

#Region "PUBLIC Sub New(ByVal FileName As String)"
    ''' <summary>
    ''' Chains to the parameterless constructor, then keeps the tree and list view references for
    ''' later use.
    ''' </summary>
    Public Sub New(ByVal FileName As String, ByRef DataTree As clsPPDataTreeview, ByRef DataListview As clsPictureDataListview)
        Me.New()
        _DataListview = DataListview
        _DataTree = DataTree
        ' A missing file raises ApplicationException with the path in its message; an existing
        ' file is opened with an empty string as OpenDatabase's second argument.
        If File.Exists(FileName) Then
            OpenDatabase(FileName, "")
        Else
            Throw New ApplicationException("Database " & FileName & " not found!")
        End If
    End Sub
#End Region

End Class
