Imports System.Collections.ObjectModel
Imports System.IO

''' <summary>
''' The collections the list views, the undo stacks and the folder history keep.
''' </summary>
Public Class clsCol

    ''' <summary>
    ''' A list whose entries are also found by a text key. The key is read from the entry at every
    ''' lookup, case-insensitively as paths on Windows, so an entry that is renamed is found under
    ''' its new name. Adding an entry under a key already present replaces that entry.
    ''' </summary>
    Public MustInherit Class clsColKeyed(Of T As Class)
        Inherits Collection(Of T)

        Protected MustOverride Function GetKey(ByVal item As T) As String

        Public Function IndexOfKey(ByVal key As String) As Integer
            If String.IsNullOrEmpty(key) Then Return -1
            For i As Integer = 0 To Count - 1
                If String.Equals(GetKey(Items(i)), key, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Public Overloads Function Contains(ByVal key As String) As Boolean
            Return IndexOfKey(key) <> -1
        End Function

        ''' <summary>
        ''' Nothing when no entry has this key.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal key As String) As T
            Get
                Dim i As Integer = IndexOfKey(key)
                If i = -1 Then Return Nothing
                Return Items(i)
            End Get
        End Property

        Public Overloads Function Remove(ByVal key As String) As Boolean
            Dim i As Integer = IndexOfKey(key)
            If i <> -1 Then RemoveAt(i)
            Return i <> -1
        End Function

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
            Dim i As Integer = IndexOfKey(GetKey(item))
            If i <> -1 Then
                RemoveAt(i)
                If i < index Then index -= 1
            End If
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    ''' <summary>
    ''' A checked or unsaved list item with the two thumbnails it showed.
    ''' </summary>
    Public Class CheckedItem
        Public lvItem As ListViewItem
        Public largeImage As Image
        Public smallImage As Image
        Public lvItemProps As Object
        ''' <summary>
        ''' The key in clsColCheckedItems; it starts as the item's Name.
        ''' </summary>
        Public FileName As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal lvItem As ListViewItem, Optional ByVal largeImage As Image = Nothing, Optional ByVal smallImage As Image = Nothing)
            Me.lvItem = lvItem
            Me.largeImage = largeImage
            Me.smallImage = smallImage
            If lvItem IsNot Nothing Then
                FileName = lvItem.Name
                lvItemProps = lvItem.Tag
            End If
        End Sub
    End Class

    ''' <summary>
    ''' CheckedItems keyed by FileName (by the item's Name while FileName is empty).
    ''' </summary>
    Public Class clsColCheckedItems
        Inherits clsColKeyed(Of CheckedItem)

        Protected Overrides Function GetKey(ByVal item As CheckedItem) As String
            If String.IsNullOrEmpty(item.FileName) AndAlso item.lvItem IsNot Nothing Then Return item.lvItem.Name
            Return item.FileName
        End Function
    End Class

    ''' <summary>
    ''' ListViewItems keyed by Name, as ListView.Items finds them.
    ''' </summary>
    Public Class clsColLVItems
        Inherits clsColKeyed(Of ListViewItem)

        Protected Overrides Function GetKey(ByVal item As ListViewItem) As String
            Return item.Name
        End Function

        ''' <summary>
        ''' Orders the items by their text, ignoring case. SortOrder.None leaves the order as it is.
        ''' </summary>
        Public Sub Sort(ByVal order As SortOrder)
            If order = SortOrder.None Then Exit Sub
            Dim sign As Integer = If(order = SortOrder.Descending, -1, 1)
            CType(Items, List(Of ListViewItem)).Sort(Function(x, y) sign * String.Compare(x.Text, y.Text, StringComparison.CurrentCultureIgnoreCase))
        End Sub
    End Class

    ''' <summary>
    ''' The undo or redo stack; the last entry is the newest.
    ''' </summary>
    Public Class clsColUndo
        Inherits Collection(Of clsUndo)

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As clsUndo)
            item._Index = index
            MyBase.InsertItem(index, item)
        End Sub

        ''' <summary>
        ''' True when an entry, or a sub-step of one, refers to the list item of this CheckedItem.
        ''' </summary>
        Public Function ContainsCheckedItem(ByVal item As CheckedItem) As Boolean
            If item Is Nothing OrElse item.lvItem Is Nothing Then Return False
            For Each r As clsUndo In Me
                If r.SelLVItem Is item.lvItem OrElse r.Subitems.ContainsCheckedItem(item) Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' One place in the Back/Forward history: a local path or the FTP/WebDAV properties, and the
    ''' image that was selected there.
    ''' </summary>
    Public Class FolderEntry
        Public Path As String
        Public ftpProps As clsFTPWebDav.FTPProps
        Public selImagePath As String
    End Class

    Public Class clsColFolder
        Inherits Collection(Of FolderEntry)

        Public Overloads Sub Add(ByVal path As String, ByVal selImagePath As String)
            Insert(Count, path, selImagePath)
        End Sub

        Public Overloads Sub Add(ByVal ftpProps As clsFTPWebDav.FTPProps, ByVal selImagePath As String)
            Insert(Count, ftpProps, selImagePath)
        End Sub

        Public Overloads Sub Insert(ByVal index As Integer, ByVal path As String, ByVal selImagePath As String)
            Insert(index, New FolderEntry With {.Path = path, .selImagePath = selImagePath})
        End Sub

        Public Overloads Sub Insert(ByVal index As Integer, ByVal ftpProps As clsFTPWebDav.FTPProps, ByVal selImagePath As String)
            Insert(index, New FolderEntry With {.ftpProps = ftpProps, .selImagePath = selImagePath})
        End Sub
    End Class

    ''' <summary>
    ''' FileSystemWatchers keyed by the folder they watch.
    ''' </summary>
    Public Class clsColFSWatcher
        Inherits clsColKeyed(Of FileSystemWatcher)

        Protected Overrides Function GetKey(ByVal item As FileSystemWatcher) As String
            Return item.Path
        End Function
    End Class

    ''' <summary>
    ''' The EXIF values of one image, in the order they were read.
    ''' </summary>
    Public Class clsColExif
        Inherits Collection(Of clsExif.ExifProperty)

        Public Overloads Sub Add(ByVal name As String, ByVal value As String, ByVal id As Integer, ByVal type As clsExif.ExifDataType)
            Add(New clsExif.ExifProperty(name, value, id, type))
        End Sub
    End Class
End Class
