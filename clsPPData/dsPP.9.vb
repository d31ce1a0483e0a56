' A strongly typed DataSet with seven tables (Pictures, CategoriesOfPictures, Categories,
' ParentCategories, Thumbs, FavFolder, Favorites) and eight named relations, each reached through
' a typed read-only property backed by a cached field. Every way of building an instance (the
' default constructor, the serialization constructor, XML reading, Clone) ends by binding those
' cached fields from the base Tables and Relations collections through InitVars. Any code that
' replaces or re-adds tables must call InitVars afterwards, or the typed properties keep returning
' old table objects or Nothing. SchemaChanged is attached to both collections only after the
' schema has been built or loaded.
Imports System.Data.SQLite
Imports System.Threading
Imports System.Xml
Imports LibBrabeTro

<Serializable(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.ComponentModel.ToolboxItem(True),  _
 System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema"),  _
 System.Xml.Serialization.XmlRootAttribute("dsPP"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0"),  _
 System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet")>  _
Partial Public Class dsPP
    Inherits DataSet

    ''' <summary>
    ''' Defaults to IncludeSchema, and Clone copies it to the copy. The serialization constructor
    ''' and ReadXmlSerializable do not read this field; they branch on the mode detected in the
    ''' incoming data.
    ''' </summary>
    Private _schemaSerializationMode As SchemaSerializationMode = SchemaSerializationMode.IncludeSchema

#Region " Class Data Variables "

#End Region

#Region " Class Properties Variables "


    ''' <summary>
    ''' Starts with one free slot, so one WaitOne succeeds before a Release is needed. The maximum
    ''' of gmaxThreadCount + 2 lets Release raise the count above one: with gmaxThreadCount = 4, up
    ''' to six releases can accumulate before Release throws SemaphoreFullException.
    ''' </summary>
    Private _Sem As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
#End Region

    <DebuggerNonUserCodeAttribute()> _
    Public Sub New()
        MyBase.New()
        ' InitClass runs between BeginInit and EndInit, so the tables and relations it adds are
        ' treated as one initialization.
        Me.BeginInit()
        Me.InitClass()
        ' The handler is attached only after InitClass, so adding the initial tables and relations
        ' does not raise SchemaChanged.
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit()
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Passing False stops the base constructor from building the schema itself, because the
        ' code below does that according to the serialization format.
        MyBase.New(info, context, False)
        ' In binary form the base constructor has already restored the tables. InitVars(False)
        ' only rebinds this class's fields and does not call each table's own InitVars.
        If (Me.IsBinarySerialized(info, context) = True) Then
            Me.InitVars(False)
            Dim schemaChangedHandler1 As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        ' Outside binary form the schema arrives as an XML string under the "XmlSchema" entry, and
        ' the rows arrive separately.
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)), String)
        If (Me.DetermineSchemaSerializationMode(info, context) = SchemaSerializationMode.IncludeSchema) Then
            ' The schema is read into a scratch DataSet first so each known table can be wrapped
            ' in its typed class. A table name missing from the schema is skipped, and its typed
            ' field stays Nothing.
            Dim ds As DataSet = New DataSet
            ds.ReadXmlSchema(New XmlTextReader(New System.IO.StringReader(strSchema)))
            If Not (ds.Tables("Pictures") Is Nothing) Then
                MyBase.Tables.Add(New PicturesDataTable(ds.Tables("Pictures")))
            End If
            If Not (ds.Tables("CategoriesOfPictures") Is Nothing) Then
                MyBase.Tables.Add(New CategoriesOfPicturesDataTable(ds.Tables("CategoriesOfPictures")))
            End If
            If Not (ds.Tables("Categories") Is Nothing) Then
                MyBase.Tables.Add(New CategoriesDataTable(ds.Tables("Categories")))
            End If
            If Not (ds.Tables("ParentCategories") Is Nothing) Then
                MyBase.Tables.Add(New ParentCategoriesDataTable(ds.Tables("ParentCategories")))
            End If
            If Not (ds.Tables("Thumbs") Is Nothing) Then
                MyBase.Tables.Add(New ThumbsDataTable(ds.Tables("Thumbs")))
            End If
            If Not (ds.Tables("FavFolder") Is Nothing) Then
                MyBase.Tables.Add(New FavFolderDataTable(ds.Tables("FavFolder")))
            End If
            If Not (ds.Tables("Favorites") Is Nothing) Then
                MyBase.Tables.Add(New FavoritesDataTable(ds.Tables("Favorites")))
            End If
            ' Dataset-level settings are copied before Merge so the merged content takes on this
            ' name, namespace, locale and case rule.
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            ' Merge with MissingSchemaAction.Add brings over whatever the typed tables did not
            ' already cover, such as relations and tables with other names.
            Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
            Me.InitVars()
        Else
            ' When the schema is excluded, it is read straight into this instance without the
            ' typed wrapping.
            Me.ReadXmlSchema(New XmlTextReader(New System.IO.StringReader(strSchema)))
        End If
        ' Row data can load only once the schema is in place, so this must follow the schema steps
        ' above.
        Me.GetSerializationData(info, context)
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub

    <DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), _
     System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property Pictures() As PicturesDataTable
        Get
            ' Returns the field bound by InitVars. It is Nothing when the dataset has no table
            ' named "Pictures"; the other table properties behave the same way.
            Return Me.tablePictures
        End Get
    End Property

    <DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), _
     System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property CategoriesOfPictures() As CategoriesOfPicturesDataTable
        Get
            Return Me.tableCategoriesOfPictures
        End Get
    End Property

    <DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), _
     System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property Categories() As CategoriesDataTable
        Get
            Return Me.tableCategories
        End Get
    End Property

    <DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), _
     System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ParentCategories() As ParentCategoriesDataTable
        Get
            Return Me.tableParentCategories
        End Get
    End Property

    <DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), _
     System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property Thumbs() As ThumbsDataTable
        Get
            Return Me.tableThumbs
        End Get
    End Property

    <DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), _
     System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property FavFolder() As FavFolderDataTable
        Get
            Return Me.tableFavFolder
        End Get
    End Property

    <DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), _
     System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property Favorites() As FavoritesDataTable
        Get
            Return Me.tableFavorites
        End Get
    End Property

    <DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.BrowsableAttribute(True), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Overrides Property SchemaSerializationMode() As SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set(ByVal value As SchemaSerializationMode)
            Me._schemaSerializationMode = value
        End Set
    End Property

    <DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Tables() As DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property

    <DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Relations() As DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property

    <DebuggerNonUserCodeAttribute()> _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit()
        Me.InitClass()
        Me.EndInit()
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Public Overrides Function Clone() As DataSet
        ' The base Clone copies the schema into a new dsPP, but the copy's typed fields still have
        ' to be bound from its own collections, hence InitVars.
        Dim cln As dsPP = CType(MyBase.Clone, dsPP)
        cln.InitVars()
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function

    <DebuggerNonUserCodeAttribute()> _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        ' False keeps designer-generated code from serializing Tables; the same applies to
        ' Relations below.
        Return False
    End Function

    <DebuggerNonUserCodeAttribute()> _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return False
    End Function

    <DebuggerNonUserCodeAttribute()> _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As XmlReader)
        If (Me.DetermineSchemaSerializationMode(reader) = SchemaSerializationMode.IncludeSchema) Then
            ' Reset removes the existing tables and relations first. Without it, adding a table
            ' whose name is already present would throw a DuplicateNameException.
            Me.Reset()
            Dim ds As DataSet = New DataSet
            ' ReadXml on the scratch set reads both the inline schema and the rows, which Merge
            ' then copies into this instance.
            ds.ReadXml(reader)
            If Not (ds.Tables("Pictures") Is Nothing) Then
                MyBase.Tables.Add(New PicturesDataTable(ds.Tables("Pictures")))
            End If
            If Not (ds.Tables("CategoriesOfPictures") Is Nothing) Then
                MyBase.Tables.Add(New CategoriesOfPicturesDataTable(ds.Tables("CategoriesOfPictures")))
            End If
            If Not (ds.Tables("Categories") Is Nothing) Then
                MyBase.Tables.Add(New CategoriesDataTable(ds.Tables("Categories")))
            End If
            If Not (ds.Tables("ParentCategories") Is Nothing) Then
                MyBase.Tables.Add(New ParentCategoriesDataTable(ds.Tables("ParentCategories")))
            End If
            If Not (ds.Tables("Thumbs") Is Nothing) Then
                MyBase.Tables.Add(New ThumbsDataTable(ds.Tables("Thumbs")))
            End If
            If Not (ds.Tables("FavFolder") Is Nothing) Then
                MyBase.Tables.Add(New FavFolderDataTable(ds.Tables("FavFolder")))
            End If
            If Not (ds.Tables("Favorites") Is Nothing) Then
                MyBase.Tables.Add(New FavoritesDataTable(ds.Tables("Favorites")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
            Me.InitVars()
        Else
            ' Without an inline schema, the XML is read against this instance's existing schema,
            ' and the fields are then rebound.
            Me.ReadXml(reader)
            Me.InitVars()
        End If
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Protected Overrides Function GetSchemaSerializable() As System.Xml.Schema.XmlSchema
        Dim stream As System.IO.MemoryStream = New System.IO.MemoryStream()
        ' The schema is written to memory and read back as an XmlSchema object for the XML
        ' serializer.
        Me.WriteXmlSchema(New XmlTextWriter(stream, Nothing))
        ' The stream is rewound after writing; without this, the reader would start at the end and
        ' find no schema.
        stream.Position = 0
        Return System.Xml.Schema.XmlSchema.Read(New XmlTextReader(stream), Nothing)
    End Function

    <DebuggerNonUserCodeAttribute()> _
    Friend Overloads Sub InitVars()
        ' The parameterless form also initializes each typed table's own fields.
        Me.InitVars(True)
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        ' CType yields Nothing when no table has this name. It throws InvalidCastException if a
        ' table with this name exists but was not created as PicturesDataTable, for example after
        ' a plain ReadXml into an emptied set.
        Me.tablePictures = CType(MyBase.Tables("Pictures"), PicturesDataTable)
        ' initTable is False only on the binary deserialization path, where each table's own
        ' InitVars is not called.
        If (initTable = True) Then
            If (Not (Me.tablePictures) Is Nothing) Then
                Me.tablePictures.InitVars()
            End If
        End If
        Me.tableCategoriesOfPictures = CType(MyBase.Tables("CategoriesOfPictures"), CategoriesOfPicturesDataTable)
        If (initTable = True) Then
            If (Not (Me.tableCategoriesOfPictures) Is Nothing) Then
                Me.tableCategoriesOfPictures.InitVars()
            End If
        End If
        Me.tableCategories = CType(MyBase.Tables("Categories"), CategoriesDataTable)
        If (initTable = True) Then
            If (Not (Me.tableCategories) Is Nothing) Then
                Me.tableCategories.InitVars()
            End If
        End If
        Me.tableParentCategories = CType(MyBase.Tables("ParentCategories"), ParentCategoriesDataTable)
        If (initTable = True) Then
            If (Not (Me.tableParentCategories) Is Nothing) Then
                Me.tableParentCategories.InitVars()
            End If
        End If
        Me.tableThumbs = CType(MyBase.Tables("Thumbs"), ThumbsDataTable)
        If (initTable = True) Then
            If (Not (Me.tableThumbs) Is Nothing) Then
                Me.tableThumbs.InitVars()
            End If
        End If
        Me.tableFavFolder = CType(MyBase.Tables("FavFolder"), FavFolderDataTable)
        If (initTable = True) Then
            If (Not (Me.tableFavFolder) Is Nothing) Then
                Me.tableFavFolder.InitVars()
            End If
        End If
        Me.tableFavorites = CType(MyBase.Tables("Favorites"), FavoritesDataTable)
        If (initTable = True) Then
            If (Not (Me.tableFavorites) Is Nothing) Then
                Me.tableFavorites.InitVars()
            End If
        End If
        ' Relations are looked up by name, and a missing relation leaves its field Nothing rather
        ' than raising an error.
        Me.relationCat_CatOPics = Me.Relations("Cat_CatOPics")
        Me.relationPics_CatOPics = Me.Relations("Pics_CatOPics")
        Me.relationParentCatParentCat_Cat = Me.Relations("ParentCatParentCat_Cat")
        Me.relationParentCatCat_Cat = Me.Relations("ParentCatCat_Cat")
        Me.relationThumbs_Pictures = Me.Relations("Thumbs_Pictures")
        Me.relationFavFolderID_ParentID = Me.Relations("FavFolderID_ParentID")
        Me.relationPics_Favorites = Me.Relations("Pics_Favorites")
        Me.relationFavFolder_Fav = Me.Relations("FavFolder_Fav")
    End Sub

End Class
