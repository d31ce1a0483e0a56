' A typed ADO.NET DataSet that holds seven picture-catalogue tables (Pictures,
' CategoriesOfPictures, Categories, ParentCategories, Thumbs, FavFolder, Favorites) and eight
' named relations between them, and also carries SQLite data adapters, current-ID counters and
' search rows for the rest of the class. The schema is built either by InitClass or by rebuilding
' it from serialization data, in the constructors and in ReadXmlSerializable. After any of these
' paths, InitVars must run so that the typed table and relation fields point at the objects now in
' Tables and Relations. The SchemaChanged handler is attached only after the schema exists, so
' building the schema does not raise it.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports wyDay.Controls
Imports System.Data.SQLite
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.ClsTypes
Imports Etier.IconHelper
Imports PictureListView
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports LibBrabeTro

<Global.System.Serializable(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.ComponentModel.ToolboxItem(true),  _
 Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema"),  _
 Global.System.Xml.Serialization.XmlRootAttribute("dsPP"),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0"),  _
 Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet")>  _
Partial Public Class dsPP
    Inherits Global.System.Data.DataSet
    
    ''' <summary>
    ''' Each typed table field is a cached reference that InitVars resolves by table name, and it
    ''' stays Nothing when no table of that name is in Tables.
    ''' </summary>
    Private tablePictures As PicturesDataTable
    
    Private tableCategoriesOfPictures As CategoriesOfPicturesDataTable
    
    Private tableCategories As CategoriesDataTable
    
    Private tableParentCategories As ParentCategoriesDataTable
    
    Private tableThumbs As ThumbsDataTable
    
    Private tableFavFolder As FavFolderDataTable
    
    Private tableFavorites As FavoritesDataTable
    
    ''' <summary>
    ''' Relation fields are looked up by name in InitVars, and a relation name that is not in
    ''' Relations leaves its field Nothing.
    ''' </summary>
    Private relationCat_CatOPics As Global.System.Data.DataRelation
    
    Private relationPics_CatOPics As Global.System.Data.DataRelation
    
    Private relationParentCatParentCat_Cat As Global.System.Data.DataRelation
    
    Private relationParentCatCat_Cat As Global.System.Data.DataRelation
    
    Private relationThumbs_Pictures As Global.System.Data.DataRelation
    
    Private relationFavFolderID_ParentID As Global.System.Data.DataRelation
    
    Private relationPics_Favorites As Global.System.Data.DataRelation
    
    Private relationFavFolder_Fav As Global.System.Data.DataRelation
    
    ''' <summary>
    ''' Kept in a plain field rather than in the schema, so Clone has to copy it by hand.
    ''' </summary>
    Private _schemaSerializationMode As Global.System.Data.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema

#Region "Constants..."
    Const ClassName As String = "clsDBPP"
#End Region

#Region "Class variables..."
    Private _blnDontUpdate As Boolean

    Private _FileName As String

    'Tables
    Private _CatID As Integer = -1
    ''' <summary>
    ''' All ID fields start at -1 rather than at the Integer default of 0.
    ''' </summary>
    Private _CatOPicsID As Integer = -1
    Private _ParentCatID As Integer = -1
    Private _PicID As Integer = -1
    Private _ThumbID As Integer = -1
    Private _FavFolderID As Integer = -1
    Private _FavID As Integer = -1

    ''' <summary>
    ''' One SQLite adapter per table; none is created here, so each stays Nothing until assigned.
    ''' </summary>
    Private _daCat As SQLiteDataAdapter
    Private _daCatOPics As SQLiteDataAdapter
    Private _daParentCat As SQLiteDataAdapter
    Private _daPics As SQLiteDataAdapter
    Private _daThumbs As SQLiteDataAdapter
    Private _daFavFolder As SQLiteDataAdapter
    Private _daFav As SQLiteDataAdapter

    Private _DataTree As clsPPDataTreeview
    Private _DataListview As clsPictureDataListview
    ''' <summary>
    ''' Created per instance before the constructor body runs, with one free slot out of a maximum
    ''' of gmaxThreadCount + 2. For example, gmaxThreadCount = 4 gives a maximum of 6, and only one
    ''' WaitOne succeeds until a Release. Releasing past the maximum throws SemaphoreFullException,
    ''' and the constructor throws if the maximum falls below the initial count of 1.
    ''' </summary>
    Private _Sem As Semaphore = New Semaphore(1, gmaxThreadCount + 2)
#End Region

#Region "Searches..."
    Private _SearchedCatOPicsRow As DataRow
    Private _SearchedPCatRow As DataRow
#End Region
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
        ' The False constructSchema flag stops the base from building the schema, because this
        ' constructor does that itself below.
        MyBase.New(info, context, false)
        ' For binary serialization the base has already restored tables and relations.
        ' InitVars(False) then only rebinds the typed fields, without asking each table to refresh
        ' its column fields.
        If (Me.IsBinarySerialized(info, context) = true) Then
            Me.InitVars(false)
            Dim schemaChangedHandler1 As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        ' The schema arrives as an XML string stored under the "XmlSchema" key.
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)),String)
        ' With IncludeSchema, the schema is parsed into a plain DataSet, and each known table is
        ' wrapped in its typed class through that class's copy constructor. A table absent from
        ' the stream is skipped and its field ends up Nothing.
        If (Me.DetermineSchemaSerializationMode(info, context) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("Pictures")) Is Nothing) Then
                MyBase.Tables.Add(New PicturesDataTable(ds.Tables("Pictures")))
            End If
            If (Not (ds.Tables("CategoriesOfPictures")) Is Nothing) Then
                MyBase.Tables.Add(New CategoriesOfPicturesDataTable(ds.Tables("CategoriesOfPictures")))
            End If
            If (Not (ds.Tables("Categories")) Is Nothing) Then
                MyBase.Tables.Add(New CategoriesDataTable(ds.Tables("Categories")))
            End If
            If (Not (ds.Tables("ParentCategories")) Is Nothing) Then
                MyBase.Tables.Add(New ParentCategoriesDataTable(ds.Tables("ParentCategories")))
            End If
            If (Not (ds.Tables("Thumbs")) Is Nothing) Then
                MyBase.Tables.Add(New ThumbsDataTable(ds.Tables("Thumbs")))
            End If
            If (Not (ds.Tables("FavFolder")) Is Nothing) Then
                MyBase.Tables.Add(New FavFolderDataTable(ds.Tables("FavFolder")))
            End If
            If (Not (ds.Tables("Favorites")) Is Nothing) Then
                MyBase.Tables.Add(New FavoritesDataTable(ds.Tables("Favorites")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            ' Merge with MissingSchemaAction.Add brings in any tables, columns and relations not
            ' added above, and preserveChanges False lets the incoming values win.
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            ' Otherwise the schema string is read straight into this instance instead of through a
            ' temporary DataSet.
            Me.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
        End If
        ' Row data is loaded only after the schema is in place on both branches, since the rows
        ' need the tables to exist.
        Me.GetSerializationData(info, context)
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Pictures() As PicturesDataTable
        Get
            Return Me.tablePictures
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CategoriesOfPictures() As CategoriesOfPicturesDataTable
        Get
            Return Me.tableCategoriesOfPictures
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Categories() As CategoriesDataTable
        Get
            Return Me.tableCategories
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property ParentCategories() As ParentCategoriesDataTable
        Get
            Return Me.tableParentCategories
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Thumbs() As ThumbsDataTable
        Get
            Return Me.tableThumbs
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property FavFolder() As FavFolderDataTable
        Get
            Return Me.tableFavFolder
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Favorites() As FavoritesDataTable
        Get
            Return Me.tableFavorites
        End Get
    End Property
    
    ''' <summary>
    ''' Read by the serialization paths above through DetermineSchemaSerializationMode and
    ''' defaulting to IncludeSchema.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.ComponentModel.BrowsableAttribute(true),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Visible)>  _
    Public Overrides Property SchemaSerializationMode() As Global.System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set
            Me._schemaSerializationMode = value
        End Set
    End Property
    
    ''' <summary>
    ''' Shadowed only to attach the Hidden designer attribute; it returns the same collection as the
    ''' base.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Tables() As Global.System.Data.DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property
    
    ''' <summary>
    ''' Shadowed for the same reason as Tables; it returns the base collection unchanged.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Relations() As Global.System.Data.DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Overrides Function Clone() As Global.System.Data.DataSet
        Dim cln As dsPP = CType(MyBase.Clone,dsPP)
        cln.InitVars
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As Global.System.Xml.XmlReader)
        If (Me.DetermineSchemaSerializationMode(reader) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Me.Reset
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXml(reader)
            If (Not (ds.Tables("Pictures")) Is Nothing) Then
                MyBase.Tables.Add(New PicturesDataTable(ds.Tables("Pictures")))
            End If
            If (Not (ds.Tables("CategoriesOfPictures")) Is Nothing) Then
                MyBase.Tables.Add(New CategoriesOfPicturesDataTable(ds.Tables("CategoriesOfPictures")))
            End If
            If (Not (ds.Tables("Categories")) Is Nothing) Then
                MyBase.Tables.Add(New CategoriesDataTable(ds.Tables("Categories")))
            End If
            If (Not (ds.Tables("ParentCategories")) Is Nothing) Then
                MyBase.Tables.Add(New ParentCategoriesDataTable(ds.Tables("ParentCategories")))
            End If
            If (Not (ds.Tables("Thumbs")) Is Nothing) Then
                MyBase.Tables.Add(New ThumbsDataTable(ds.Tables("Thumbs")))
            End If
            If (Not (ds.Tables("FavFolder")) Is Nothing) Then
                MyBase.Tables.Add(New FavFolderDataTable(ds.Tables("FavFolder")))
            End If
            If (Not (ds.Tables("Favorites")) Is Nothing) Then
                MyBase.Tables.Add(New FavoritesDataTable(ds.Tables("Favorites")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            ' Without an inline schema, the XML is read into the existing schema and the typed
            ' fields are rebound afterwards.
            Me.ReadXml(reader)
            Me.InitVars
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Protected Overrides Function GetSchemaSerializable() As Global.System.Xml.Schema.XmlSchema
        Dim stream As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
        Me.WriteXmlSchema(New Global.System.Xml.XmlTextWriter(stream, Nothing))
        ' Rewinding is required, because the writer leaves the position at the end and
        ' XmlSchema.Read would otherwise find nothing to read.
        stream.Position = 0
        Return Global.System.Xml.Schema.XmlSchema.Read(New Global.System.Xml.XmlTextReader(stream), Nothing)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Overloads Sub InitVars()
        Me.InitVars(true)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        Me.tablePictures = CType(MyBase.Tables("Pictures"),PicturesDataTable)
        If (initTable = true) Then
            If (Not (Me.tablePictures) Is Nothing) Then
                Me.tablePictures.InitVars
            End If
        End If
        Me.tableCategoriesOfPictures = CType(MyBase.Tables("CategoriesOfPictures"),CategoriesOfPicturesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableCategoriesOfPictures) Is Nothing) Then
                Me.tableCategoriesOfPictures.InitVars
            End If
        End If
        Me.tableCategories = CType(MyBase.Tables("Categories"),CategoriesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableCategories) Is Nothing) Then
                Me.tableCategories.InitVars
            End If
        End If
        Me.tableParentCategories = CType(MyBase.Tables("ParentCategories"),ParentCategoriesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableParentCategories) Is Nothing) Then
                Me.tableParentCategories.InitVars
            End If
        End If
        Me.tableThumbs = CType(MyBase.Tables("Thumbs"),ThumbsDataTable)
        If (initTable = true) Then
            If (Not (Me.tableThumbs) Is Nothing) Then
                Me.tableThumbs.InitVars
            End If
        End If
        Me.tableFavFolder = CType(MyBase.Tables("FavFolder"),FavFolderDataTable)
        If (initTable = true) Then
            If (Not (Me.tableFavFolder) Is Nothing) Then
                Me.tableFavFolder.InitVars
            End If
        End If
        Me.tableFavorites = CType(MyBase.Tables("Favorites"),FavoritesDataTable)
        If (initTable = true) Then
            If (Not (Me.tableFavorites) Is Nothing) Then
                Me.tableFavorites.InitVars
            End If
        End If
        ' Relations are rebound by name after the tables, and each field becomes Nothing when the
        ' schema lacks that relation.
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
