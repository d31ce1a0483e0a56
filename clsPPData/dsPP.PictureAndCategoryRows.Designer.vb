Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Xml
Imports System.Data.SQLite
Imports LibBrabeTro


Partial Public Class dsPP
    Inherits DataSet
    
    Partial Public Class FavoritesDataTable
        Inherits DataTable
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overloads Shared Function GetTypedTableSchema(ByVal xs As System.Xml.Schema.XmlSchemaSet) As System.Xml.Schema.XmlSchemaComplexType
            Dim type As System.Xml.Schema.XmlSchemaComplexType = New System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As System.Xml.Schema.XmlSchemaSequence = New System.Xml.Schema.XmlSchemaSequence()
            Dim ds As dsPP = New dsPP()
            Dim any1 As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As System.Xml.Schema.XmlSchemaAttribute = New System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As System.Xml.Schema.XmlSchemaAttribute = New System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "FavoritesDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As System.IO.MemoryStream = New System.IO.MemoryStream()
                Dim s2 As System.IO.MemoryStream = New System.IO.MemoryStream()
                Try 
                    Dim schema As System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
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
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class PicturesRow
        Inherits System.Data.DataRow
        
        Private tablePictures As PicturesDataTable
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tablePictures = CType(Me.Table,PicturesDataTable)
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ID() As Long
            Get
                Return CType(Me(Me.tablePictures.IDColumn),Long)
            End Get
            Set
                Me(Me.tablePictures.IDColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property File() As String
            Get
                Try 
                    Return CType(Me(Me.tablePictures.FileColumn),String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte File in Tabelle Pictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePictures.FileColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Comment() As String
            Get
                Try 
                    Return CType(Me(Me.tablePictures.CommentColumn),String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Comment in Tabelle Pictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePictures.CommentColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Description() As String
            Get
                Try 
                    Return CType(Me(Me.tablePictures.DescriptionColumn),String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Description in Tabelle Pictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePictures.DescriptionColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Name() As String
            Get
                Try 
                    Return CType(Me(Me.tablePictures.NameColumn),String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Name in Tabelle Pictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePictures.NameColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property DateLastChange() As Date
            Get
                Try 
                    Return CType(Me(Me.tablePictures.DateLastChangeColumn),Date)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte DateLastChange in Tabelle Pictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePictures.DateLastChangeColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property DateCreated() As Date
            Get
                Try 
                    Return CType(Me(Me.tablePictures.DateCreatedColumn),Date)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte DateCreated in Tabelle Pictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePictures.DateCreatedColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Width() As Long
            Get
                Try 
                    Return CType(Me(Me.tablePictures.WidthColumn),Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Width in Tabelle Pictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePictures.WidthColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Height() As Long
            Get
                Try 
                    Return CType(Me(Me.tablePictures.HeightColumn),Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Height in Tabelle Pictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePictures.HeightColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Size() As Long
            Get
                Try 
                    Return CType(Me(Me.tablePictures.SizeColumn),Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Size in Tabelle Pictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePictures.SizeColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Flags() As Long
            Get
                Try 
                    Return CType(Me(Me.tablePictures.FlagsColumn),Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Flags in Tabelle Pictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePictures.FlagsColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsFileNull() As Boolean
            Return Me.IsNull(Me.tablePictures.FileColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetFileNull()
            Me(Me.tablePictures.FileColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsCommentNull() As Boolean
            Return Me.IsNull(Me.tablePictures.CommentColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetCommentNull()
            Me(Me.tablePictures.CommentColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsDescriptionNull() As Boolean
            Return Me.IsNull(Me.tablePictures.DescriptionColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetDescriptionNull()
            Me(Me.tablePictures.DescriptionColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsNameNull() As Boolean
            Return Me.IsNull(Me.tablePictures.NameColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetNameNull()
            Me(Me.tablePictures.NameColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsDateLastChangeNull() As Boolean
            Return Me.IsNull(Me.tablePictures.DateLastChangeColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetDateLastChangeNull()
            Me(Me.tablePictures.DateLastChangeColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsDateCreatedNull() As Boolean
            Return Me.IsNull(Me.tablePictures.DateCreatedColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetDateCreatedNull()
            Me(Me.tablePictures.DateCreatedColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsWidthNull() As Boolean
            Return Me.IsNull(Me.tablePictures.WidthColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetWidthNull()
            Me(Me.tablePictures.WidthColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsHeightNull() As Boolean
            Return Me.IsNull(Me.tablePictures.HeightColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetHeightNull()
            Me(Me.tablePictures.HeightColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsSizeNull() As Boolean
            Return Me.IsNull(Me.tablePictures.SizeColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetSizeNull()
            Me(Me.tablePictures.SizeColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsFlagsNull() As Boolean
            Return Me.IsNull(Me.tablePictures.FlagsColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetFlagsNull()
            Me(Me.tablePictures.FlagsColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function GetFavoritesRows() As FavoritesRow()
            If (Me.Table.ChildRelations("Pics_Favorites") Is Nothing) Then
                Return New FavoritesRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("Pics_Favorites")),FavoritesRow())
            End If
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function GetThumbsRows() As ThumbsRow()
            If (Me.Table.ChildRelations("Thumbs_Pictures") Is Nothing) Then
                Return New ThumbsRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("Thumbs_Pictures")),ThumbsRow())
            End If
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function GetCategoriesOfPicturesRows() As CategoriesOfPicturesRow()
            If (Me.Table.ChildRelations("Pics_CatOPics") Is Nothing) Then
                Return New CategoriesOfPicturesRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("Pics_CatOPics")),CategoriesOfPicturesRow())
            End If
        End Function
        
        Private Shared clsInstanceMaxCount As New Threading.Semaphore(1, gmaxThreadCount + 2)
        Public Function GetThumbsRowsAndFill() As ThumbsRow()
            gStatus = "clsDBPP.GetThumbsRowsAndFill Start"
            Try
                clsInstanceMaxCount.WaitOne()
                If Me.RowState <> DataRowState.Deleted AndAlso Me.RowState <> DataRowState.Detached Then
                    If Me.GetThumbsRows.GetUpperBound(0) = -1 Then
                        CType(Me.Table.DataSet, dsPP).FillThumbs(Me.ID(), CType(Nothing, SQLiteTransaction))
                    End If
                    GetThumbsRowsAndFill = Me.GetThumbsRows
                Else
                    GetThumbsRowsAndFill = Nothing
                End If
            Finally
                clsInstanceMaxCount.Release()
            End Try
        End Function
        Public Function GetExistingCatOPicsRowsCount() As Integer
            Dim I As Integer = 0
            For Each row As CategoriesOfPicturesRow In Me.GetCategoriesOfPicturesRows()
                If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then I += 1
            Next
            Return I
        End Function
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class CategoriesOfPicturesRow
        Inherits System.Data.DataRow
        
        Private tableCategoriesOfPictures As CategoriesOfPicturesDataTable
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableCategoriesOfPictures = CType(Me.Table,CategoriesOfPicturesDataTable)
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ID() As Long
            Get
                Return CType(Me(Me.tableCategoriesOfPictures.IDColumn),Long)
            End Get
            Set
                Me(Me.tableCategoriesOfPictures.IDColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PictureID() As Long
            Get
                Try 
                    Return CType(Me(Me.tableCategoriesOfPictures.PictureIDColumn),Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte PictureID in Tabelle CategoriesOfPictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableCategoriesOfPictures.PictureIDColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property CategoryID() As Long
            Get
                Try 
                    Return CType(Me(Me.tableCategoriesOfPictures.CategoryIDColumn),Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte CategoryID in Tabelle CategoriesOfPictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableCategoriesOfPictures.CategoryIDColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Position() As Long
            Get
                Try 
                    Return CType(Me(Me.tableCategoriesOfPictures.PositionColumn),Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Position in Tabelle CategoriesOfPictures ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableCategoriesOfPictures.PositionColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property CategoriesRow() As CategoriesRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("Cat_CatOPics")),CategoriesRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("Cat_CatOPics"))
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PicturesRow() As PicturesRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("Pics_CatOPics")),PicturesRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("Pics_CatOPics"))
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPictureIDNull() As Boolean
            Return Me.IsNull(Me.tableCategoriesOfPictures.PictureIDColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPictureIDNull()
            Me(Me.tableCategoriesOfPictures.PictureIDColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsCategoryIDNull() As Boolean
            Return Me.IsNull(Me.tableCategoriesOfPictures.CategoryIDColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetCategoryIDNull()
            Me(Me.tableCategoriesOfPictures.CategoryIDColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPositionNull() As Boolean
            Return Me.IsNull(Me.tableCategoriesOfPictures.PositionColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPositionNull()
            Me(Me.tableCategoriesOfPictures.PositionColumn) = System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class CategoriesRow
        Inherits System.Data.DataRow
        
        Private tableCategories As CategoriesDataTable
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableCategories = CType(Me.Table,CategoriesDataTable)
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ID() As Long
            Get
                Return CType(Me(Me.tableCategories.IDColumn),Long)
            End Get
            Set
                Me(Me.tableCategories.IDColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Name() As String
            Get
                Try 
                    Return CType(Me(Me.tableCategories.NameColumn),String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Name in Tabelle Categories ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableCategories.NameColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsNameNull() As Boolean
            Return Me.IsNull(Me.tableCategories.NameColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetNameNull()
            Me(Me.tableCategories.NameColumn) = System.Convert.DBNull
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function GetParentCategoriesRowsByParentCatParentCat_Cat() As ParentCategoriesRow()
            If (Me.Table.ChildRelations("ParentCatParentCat_Cat") Is Nothing) Then
                Return New ParentCategoriesRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("ParentCatParentCat_Cat")),ParentCategoriesRow())
            End If
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function GetParentCategoriesRowsByParentCatCat_Cat() As ParentCategoriesRow()
            If (Me.Table.ChildRelations("ParentCatCat_Cat") Is Nothing) Then
                Return New ParentCategoriesRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("ParentCatCat_Cat")),ParentCategoriesRow())
            End If
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function GetCategoriesOfPicturesRows() As CategoriesOfPicturesRow()
            If (Me.Table.ChildRelations("Cat_CatOPics") Is Nothing) Then
                Return New CategoriesOfPicturesRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("Cat_CatOPics")),CategoriesOfPicturesRow())
            End If
        End Function
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Partial Public Class ParentCategoriesRow
        Inherits System.Data.DataRow
        
        Private tableParentCategories As ParentCategoriesDataTable
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableParentCategories = CType(Me.Table,ParentCategoriesDataTable)
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ID() As Long
            Get
                Return CType(Me(Me.tableParentCategories.IDColumn),Long)
            End Get
            Set
                Me(Me.tableParentCategories.IDColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property CategoryID() As Long
            Get
                Try 
                    Return CType(Me(Me.tableParentCategories.CategoryIDColumn),Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte CategoryID in Tabelle ParentCategories ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableParentCategories.CategoryIDColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ParentCategoryID() As Long
            Get
                Try 
                    Return CType(Me(Me.tableParentCategories.ParentCategoryIDColumn),Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte ParentCategoryID in Tabelle ParentCategories ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableParentCategories.ParentCategoryIDColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Folder() As String
            Get
                Try 
                    Return CType(Me(Me.tableParentCategories.FolderColumn),String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Folder in Tabelle ParentCategories ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableParentCategories.FolderColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Options() As Long
            Get
                Try 
                    Return CType(Me(Me.tableParentCategories.OptionsColumn),Long)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Der Wert für Spalte Options in Tabelle ParentCategories ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableParentCategories.OptionsColumn) = value
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property CategoriesRowByParentCatParentCat_Cat() As CategoriesRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("ParentCatParentCat_Cat")),CategoriesRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("ParentCatParentCat_Cat"))
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property CategoriesRowByParentCatCat_Cat() As CategoriesRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("ParentCatCat_Cat")),CategoriesRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("ParentCatCat_Cat"))
            End Set
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsCategoryIDNull() As Boolean
            Return Me.IsNull(Me.tableParentCategories.CategoryIDColumn)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetCategoryIDNull()
            Me(Me.tableParentCategories.CategoryIDColumn) = System.Convert.DBNull
        End Sub
    End Class
    
End Class
