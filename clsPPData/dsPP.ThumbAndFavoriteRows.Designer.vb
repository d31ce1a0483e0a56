Option Strict Off
Option Explicit On

Partial Public Class dsPP
    Inherits Global.System.Data.DataSet
    
    Partial Public Class ParentCategoriesRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsParentCategoryIDNull() As Boolean
            Return Me.IsNull(Me.tableParentCategories.ParentCategoryIDColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetParentCategoryIDNull()
            Me(Me.tableParentCategories.ParentCategoryIDColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsFolderNull() As Boolean
            Return Me.IsNull(Me.tableParentCategories.FolderColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetFolderNull()
            Me(Me.tableParentCategories.FolderColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsOptionsNull() As Boolean
            Return Me.IsNull(Me.tableParentCategories.OptionsColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetOptionsNull()
            Me(Me.tableParentCategories.OptionsColumn) = Global.System.Convert.DBNull
        End Sub
        
        Public Property AddFilesOnCheck() As Boolean
            Get
                Return (Options And 1L) = 1L
            End Get
            Set
                Dim e As Long = 1L
                Options = Options And Not e Or -CInt(value) * 1
            End Set
        End Property
        
        Public Property RemoveFilesOnCheck() As Boolean
            Get
                Return (Options And 2L) = 2L
            End Get
            Set
                Dim e As Long = 2L
                Options = Options And Not e Or -CInt(value) * 2
            End Set
        End Property
        
        Public Property UpdateFilesOnCheck() As Boolean
            Get
                Return (Options And 4L) = 4L
            End Get
            Set
                Dim e As Long = 4L
                Options = Options And Not e Or -CInt(value) * 4
            End Set
        End Property
        
        Public Property AutoUpdate() As Boolean
            Get
                Return (Options And 8L) = 8L
            End Get
            Set
                Dim e As Long = 8L
                Options = Options And Not e Or -CInt(value) * 8
            End Set
        End Property
        
        Public Property IsSlideShow() As Boolean
            Get
                Return (Options And 256L) = 256L
            End Get
            Set
                Dim e As Long = 256L
                Options = Options And Not e Or -CInt(value) * 256
            End Set
        End Property
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class ThumbsRow
        Inherits Global.System.Data.DataRow
        
        Private tableThumbs As ThumbsDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableThumbs = CType(Me.Table,ThumbsDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ID() As Long
            Get
                Return CType(Me(Me.tableThumbs.IDColumn),Long)
            End Get
            Set
                Me(Me.tableThumbs.IDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PictureID() As Long
            Get
                Try 
                    Return CType(Me(Me.tableThumbs.PictureIDColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte PictureID in Tabelle Thumbs ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableThumbs.PictureIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Size() As Long
            Get
                Try 
                    Return CType(Me(Me.tableThumbs.SizeColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Size in Tabelle Thumbs ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableThumbs.SizeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Thumb() As Byte()
            Get
                Try 
                    Return CType(Me(Me.tableThumbs.ThumbColumn),Byte())
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Thumb in Tabelle Thumbs ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableThumbs.ThumbColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PicturesRow() As PicturesRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("Thumbs_Pictures")),PicturesRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("Thumbs_Pictures"))
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPictureIDNull() As Boolean
            Return Me.IsNull(Me.tableThumbs.PictureIDColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPictureIDNull()
            Me(Me.tableThumbs.PictureIDColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsSizeNull() As Boolean
            Return Me.IsNull(Me.tableThumbs.SizeColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetSizeNull()
            Me(Me.tableThumbs.SizeColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsThumbNull() As Boolean
            Return Me.IsNull(Me.tableThumbs.ThumbColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetThumbNull()
            Me(Me.tableThumbs.ThumbColumn) = Global.System.Convert.DBNull
        End Sub
        
        Public Property ThumbsFast() As Boolean
            Get
                Return Size >= 0L
            End Get
            Set
                If value Then
                    Size = Math.Abs(Size)
                Else
                    Size = -Math.Abs(Size)
                End If
            End Set
        End Property
        
        Public Property AbsSize() As Long
            Get
                Return Math.Abs(Size)
            End Get
            Set
                With Me
                    .Size = If(ThumbsFast, value, -value)
                End With
            End Set
        End Property
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class FavFolderRow
        Inherits Global.System.Data.DataRow
        
        Private tableFavFolder As FavFolderDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableFavFolder = CType(Me.Table,FavFolderDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ID() As Long
            Get
                Return CType(Me(Me.tableFavFolder.IDColumn),Long)
            End Get
            Set
                Me(Me.tableFavFolder.IDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property Name() As String
            Get
                Try 
                    Return CType(Me(Me.tableFavFolder.NameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Name in Tabelle FavFolder ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableFavFolder.NameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ParentID() As Long
            Get
                Try 
                    Return CType(Me(Me.tableFavFolder.ParentIDColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte ParentID in Tabelle FavFolder ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableFavFolder.ParentIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property FavFolderRowParent() As FavFolderRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("FavFolderID_ParentID")),FavFolderRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("FavFolderID_ParentID"))
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsNameNull() As Boolean
            Return Me.IsNull(Me.tableFavFolder.NameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetNameNull()
            Me(Me.tableFavFolder.NameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsParentIDNull() As Boolean
            Return Me.IsNull(Me.tableFavFolder.ParentIDColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetParentIDNull()
            Me(Me.tableFavFolder.ParentIDColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function GetFavoritesRows() As FavoritesRow()
            If (Me.Table.ChildRelations("FavFolder_Fav") Is Nothing) Then
                Return New FavoritesRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("FavFolder_Fav")),FavoritesRow())
            End If
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function GetFavFolderRows() As FavFolderRow()
            If (Me.Table.ChildRelations("FavFolderID_ParentID") Is Nothing) Then
                Return New FavFolderRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("FavFolderID_ParentID")),FavFolderRow())
            End If
        End Function
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class FavoritesRow
        Inherits Global.System.Data.DataRow
        
        Private tableFavorites As FavoritesDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableFavorites = CType(Me.Table,FavoritesDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property FolderID() As Long
            Get
                Try 
                    Return CType(Me(Me.tableFavorites.FolderIDColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte FolderID in Tabelle Favorites ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableFavorites.FolderIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property ID() As Long
            Get
                Return CType(Me(Me.tableFavorites.IDColumn),Long)
            End Get
            Set
                Me(Me.tableFavorites.IDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property File() As String
            Get
                Try 
                    Return CType(Me(Me.tableFavorites.FileColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte File in Tabelle Favorites ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableFavorites.FileColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PictureID() As Long
            Get
                Try 
                    Return CType(Me(Me.tableFavorites.PictureIDColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte PictureID in Tabelle Favorites ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableFavorites.PictureIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property NodePath() As String
            Get
                Try 
                    Return CType(Me(Me.tableFavorites.NodePathColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte NodePath in Tabelle Favorites ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableFavorites.NodePathColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property PicturesRow() As PicturesRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("Pics_Favorites")),PicturesRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("Pics_Favorites"))
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property FavFolderRow() As FavFolderRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("FavFolder_Fav")),FavFolderRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("FavFolder_Fav"))
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsFolderIDNull() As Boolean
            Return Me.IsNull(Me.tableFavorites.FolderIDColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetFolderIDNull()
            Me(Me.tableFavorites.FolderIDColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsFileNull() As Boolean
            Return Me.IsNull(Me.tableFavorites.FileColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetFileNull()
            Me(Me.tableFavorites.FileColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsPictureIDNull() As Boolean
            Return Me.IsNull(Me.tableFavorites.PictureIDColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetPictureIDNull()
            Me(Me.tableFavorites.PictureIDColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Function IsNodePathNull() As Boolean
            Return Me.IsNull(Me.tableFavorites.NodePathColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub SetNodePathNull()
            Me(Me.tableFavorites.NodePathColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class PicturesRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As PicturesRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As PicturesRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As PicturesRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class CategoriesOfPicturesRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As CategoriesOfPicturesRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As CategoriesOfPicturesRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As CategoriesOfPicturesRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class CategoriesRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As CategoriesRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As CategoriesRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As CategoriesRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class ParentCategoriesRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As ParentCategoriesRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As ParentCategoriesRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As ParentCategoriesRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class ThumbsRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As ThumbsRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As ThumbsRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As ThumbsRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class FavFolderRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As FavFolderRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As FavFolderRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As FavFolderRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
    Public Class FavoritesRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As FavoritesRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New(ByVal row As FavoritesRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Row() As FavoritesRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
    <Global.System.SerializableAttribute()>  _
    Public Class CategoryMayNotBeAddedToItselfException
        Inherits Global.System.ApplicationException
        
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        
        Public Sub New(ByVal message As String, ByVal inner As Global.System.Exception)
            MyBase.New(message, inner)
        End Sub
        
        Public Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class
    
    Public Delegate Sub PicturesRowChangeEventHandler(ByVal sender As Object, ByVal e As PicturesRowChangeEvent)
    
    Public Delegate Sub CategoriesOfPicturesRowChangeEventHandler(ByVal sender As Object, ByVal e As CategoriesOfPicturesRowChangeEvent)
    
    Public Delegate Sub CategoriesRowChangeEventHandler(ByVal sender As Object, ByVal e As CategoriesRowChangeEvent)
    
    Public Delegate Sub ParentCategoriesRowChangeEventHandler(ByVal sender As Object, ByVal e As ParentCategoriesRowChangeEvent)
    
    Public Delegate Sub ThumbsRowChangeEventHandler(ByVal sender As Object, ByVal e As ThumbsRowChangeEvent)
    
    Public Delegate Sub FavFolderRowChangeEventHandler(ByVal sender As Object, ByVal e As FavFolderRowChangeEvent)
    
    Public Delegate Sub FavoritesRowChangeEventHandler(ByVal sender As Object, ByVal e As FavoritesRowChangeEvent)
    
End Class
