' Extends the picture list view with FTP-aware parts: a ListViewItem subclass that carries an
' FTPProps record and writes it into its columns, an item collection whose overridden Add and
' Insert overloads create that subclass, and a keyed collection of such items ordered by name. An
' item built from FTPProps takes the full URI as its Name, and that Name is the key for both the
' string indexer and the keyed collection. Column refresh goes through UpdateFromFTPProps, which
' moves to the list view's UI thread when called from another thread.
Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel
Imports PictureListView
Imports LibBrabeTro
Imports LibBrabeTro.clsFTPWebDav

Partial Public Class clsPictureFTPListview
    Inherits ucPictureListview

    ''' <summary>
    ''' Carries one on/off flag in the EnableMenusEventHandler signature declared below.
    ''' </summary>
    Public Class EnableMenusEventArgs
        Inherits EventArgs
        Public enable As Boolean
        Public Sub New(enable As Boolean)
            Me.enable = enable
        End Sub
    End Class

    ''' <summary>
    ''' Insert position choice; undefined is the first member and so the default zero value.
    ''' </summary>
    Public Enum EnumcMnuInsert
        undefined
        cancel
        before
        after
    End Enum

    ''' <summary>
    ''' ListViewItem that keeps its FTP metadata next to the displayed text, so a list row leads
    ''' back to the remote entry.
    ''' </summary>
    Public Class FTPLVItem : Inherits System.Windows.Forms.ListViewItem

        Private _FTPProps As FTPProps = Nothing
        Public Property FTPProps() As FTPProps
            Get
                ' Lazily creates an empty FTPProps so a read never returns Nothing; the setter
                ' still accepts Nothing, and the next read replaces it.
                If _FTPProps Is Nothing Then _FTPProps = New FTPProps
                Return _FTPProps
            End Get
            Set(ByVal value As FTPProps)
                _FTPProps = value
            End Set
        End Property
        Public Overrides Function Clone() As Object
            ' The base clone is cast back to FTPLVItem; if it is not one, CType throws
            ' InvalidCastException.
            Return CType(MyBase.Clone(), FTPLVItem)
        End Function

        Public Overrides Sub Remove()
            MyBase.Remove()
        End Sub
        Public Delegate Sub UpdateFromFTPPropsCallBack()
        Public Sub UpdateFromFTPProps()
            ' Written before the thread check, so a cross-thread call sets the shared status
            ' string twice.
            ClsGlobal.gStatus = "clsPictureFTPListview.UpdateFromPictureRow Start"
            ' Off the UI thread, re-enters this method through Invoke, which waits until the UI
            ' thread has run it.
            If Me.ListView.InvokeRequired Then
                Dim x As New UpdateFromFTPPropsCallBack(AddressOf UpdateFromFTPProps)
                ListView.Invoke(x)
            Else
                ' Reads _FTPProps directly, so FTPProps must have been set or read beforehand.
                ' Items with fewer than six sub-items are left unchanged.
                If Me.SubItems.Count < 6 Then Exit Sub
                Text = _FTPProps.FullUri.ToString
                ' Missing file info counts as size 0, which is not negative, so the size column is
                ' still written.
                Dim Size = If(_FTPProps.extFileInfo Is Nothing, 0, _FTPProps.extFileInfo.Size)
                ' A negative size skips only the size column; the date and dimension columns below
                ' are still reset.
                If Size < 0 Then
                    GoTo WeiterWithIcon
                End If
                With SubItems(1)
                    ' Above 1 MiB shows megabytes, otherwise kilobytes, with four decimals and
                    ' escaped unit letters: 3,145,728 bytes gives 3.0000MB, 2,048 gives 2.0000KB,
                    ' exactly 1,048,576 gives 1,024.0000KB, and 0 gives .0000KB because the #
                    ' digits drop the leading zero.
                    .Text = If(Size > 1024 * 1024, (Size / (1024 * 1024)).ToString("#,###.0000\M\B"), (Size / (1024)).ToString("#,###.0000\K\B"))
                    ' The Tag keeps the raw byte count beside the formatted text.
                    .Tag = Size
                End With
WeiterWithIcon:
                With SubItems(2)
                    .Text = ""
                    .Tag = CInt(0)
                End With
                With SubItems(3)
                    ' Without file info the date column gets empty text and DateTime.MinValue as
                    ' its tag.
                    .Text = If(_FTPProps.extFileInfo Is Nothing, "", CType(_FTPProps.extFileInfo.Date, String))
                    .Tag = If(_FTPProps.extFileInfo Is Nothing, DateTime.MinValue, _FTPProps.extFileInfo.Date)
                End With

                ' Dimensions are reset to 0X0 with a 0 by 0 Size tag; column 4 is not touched.
                SubItems(5).Text = CInt(0) & "X" & CInt(0)
                SubItems(5).Tag = New Size(0, 0)
            End If
        End Sub
        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Sub New(ByVal text As String)
            MyBase.New(text)
        End Sub

        Public Sub New(ByVal text As String, ByVal ImageIndex As Integer)
            MyBase.New(text, ImageIndex)
        End Sub

        Public Sub New(ByVal Items() As String)
            MyBase.New(Items)
        End Sub

        Public Sub New(ByVal Items() As String, ByVal ImageIndex As Integer)
            MyBase.New(Items, ImageIndex)
        End Sub

        Public Sub New(ByVal items() As String, ByVal ImageIndex As Integer, ByVal ForeColor As System.Drawing.Color, ByVal BackColor As System.Drawing.Color, ByVal Font As System.Drawing.Font)
            MyBase.New(items, ImageIndex, ForeColor, BackColor, Font)
        End Sub

        Public Sub New(ByVal SubItems() As System.Windows.Forms.ListViewItem.ListViewSubItem, ByVal ImageIndex As Integer)
            MyBase.New(SubItems, ImageIndex)
        End Sub

        Public Sub New(ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Group)
        End Sub

        Public Sub New(ByVal Text As String, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Text, Group)
        End Sub

        Public Sub New(ByVal text As String, ByVal ImageIndex As Integer, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(text, ImageIndex, group)
        End Sub

        Public Sub New(ByVal Items() As String, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, group)
        End Sub

        Public Sub New(ByVal Items() As String, ByVal ImageIndex As Integer, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, ImageIndex, group)
        End Sub

        Public Sub New(ByVal Items() As String, ByVal ImageIndex As Integer, ByVal foreColor As System.Drawing.Color, ByVal BackColor As System.Drawing.Color, ByVal Font As System.Drawing.Font, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, ImageIndex, foreColor, BackColor, Font, group)
        End Sub

        Public Sub New(ByVal SubItems() As System.Windows.Forms.ListViewItem.ListViewSubItem, ByVal ImageIndex As Integer, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(SubItems, ImageIndex, Group)
        End Sub

        Public Sub New(ByVal text As String, ByVal ImageKey As String)
            MyBase.New(text, ImageKey)
        End Sub

        Public Sub New(ByVal Items() As String, ByVal ImageKey As String)
            MyBase.New(Items, ImageKey)
        End Sub

        Public Sub New(ByVal Items() As String, ByVal ImageKey As String, ByVal ForeColor As System.Drawing.Color, ByVal BackColor As System.Drawing.Color, ByVal Font As System.Drawing.Font)
            MyBase.New(Items, ImageKey, ForeColor, BackColor, Font)
        End Sub

        Public Sub New(ByVal SubItems() As System.Windows.Forms.ListViewItem.ListViewSubItem, ByVal ImageKey As String)
            MyBase.New(SubItems, ImageKey)
        End Sub

        Public Sub New(ByVal Text As String, ByVal ImageKey As String, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Text, ImageKey, group)
        End Sub

        Public Sub New(ByVal Items() As String, ByVal ImageKey As String, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, ImageKey, Group)
        End Sub

        Public Sub New(ByVal Items() As String, ByVal ImageKey As String, ByVal ForeColor As System.Drawing.Color, ByVal BackColor As System.Drawing.Color, ByVal Font As System.Drawing.Font, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, ImageKey, ForeColor, BackColor, Font, Group)
        End Sub

        Public Sub New(ByVal SubItems() As System.Windows.Forms.ListViewItem.ListViewSubItem, ByVal ImageKey As String, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(SubItems, ImageKey, group)
        End Sub

        Public Sub New(ftpProps As FTPProps)
            _FTPProps = ftpProps
            If _FTPProps.extFileInfo IsNot Nothing Then
                Me.Text = _FTPProps.extFileInfo.Name
            ElseIf Not String.IsNullOrEmpty(_FTPProps.File) Then
                Me.Text = _FTPProps.File
            ElseIf Not String.IsNullOrEmpty(_FTPProps.Folder) Then
                Me.Text = _FTPProps.Folder
            ElseIf ftpProps.ServerUri.ToString.LastIndexOf("/") <> -1 Then
                Me.Text = _FTPProps.ServerUri.ToString.Substring(ftpProps.ServerUri.ToString.LastIndexOf("/") + 1)
            Else
                Me.Text = _FTPProps.ServerUri.ToString()
            End If
            ' Name becomes the full URI, the key used by the string indexer and by
            ' clsColFTPLVItems.
            Me.Name = _FTPProps.FullUri.ToString
        End Sub
    End Class

    ''' <summary>
    ''' Overridden Add and Insert overloads wrap the text in an FTPLVItem, so the typed indexers and
    ''' AddFTPItem casts succeed for items added through them.
    ''' </summary>
    Public Class FTPLVItemCol
        Inherits System.Windows.Forms.ListView.ListViewItemCollection

        Public Sub New(ByVal owner As System.Windows.Forms.ListView)
            MyBase.New(owner)
        End Sub

        Public Overloads Overrides Function Add(ByVal text As String) As System.Windows.Forms.ListViewItem
            Add = New FTPLVItem(text)
            MyBase.Add(Add)
        End Function

        Public Overloads Overrides Function Add(ByVal key As String, ByVal text As String, ByVal imageIndex As Integer) As System.Windows.Forms.ListViewItem
            Add = New FTPLVItem(text, imageIndex)
            Add.Name = key
            Return MyBase.Add(Add)
        End Function

        Public Overloads Overrides Function Add(ByVal text As String, ByVal imageIndex As Integer) As System.Windows.Forms.ListViewItem
            Add = New FTPLVItem(text, imageIndex)
            Return MyBase.Add(Add)
        End Function

        Public Overloads Overrides Function Add(ByVal text As String, ByVal imageKey As String) As System.Windows.Forms.ListViewItem
            Add = New FTPLVItem(text, imageKey)
            MyBase.Add(Add)
        End Function

        Public Overloads Overrides Function Add(ByVal key As String, ByVal text As String, ByVal imageKey As String) As System.Windows.Forms.ListViewItem
            Add = New FTPLVItem(text, imageKey)
            Add.Name = key
            MyBase.Add(Add)
        End Function

        Public Overloads Overrides Function Insert(ByVal index As Integer, ByVal key As String, ByVal text As String, ByVal imageIndex As Integer) As System.Windows.Forms.ListViewItem
            Insert = New FTPLVItem(text, imageIndex)
            Insert.Name = key
            MyBase.Insert(index, Insert)
        End Function

        Public Overloads Overrides Sub Remove(ByVal item As System.Windows.Forms.ListViewItem)
            MyBase.Remove(item)
        End Sub

        ''' <summary>
        ''' Shadows the base indexer with an FTPLVItem-typed one; TryCast gives Nothing for an item
        ''' of another type instead of throwing.
        ''' </summary>
        Default Public Shadows Property FTPItem(ByVal index As Integer) As FTPLVItem
            Get
                Return TryCast(MyBase.Item(index), FTPLVItem)
            End Get
            Set(ByVal value As FTPLVItem)
                MyBase.Item(index) = value
            End Set
        End Property

        Default Public Shadows ReadOnly Property FTPItem(ByVal Key As String) As FTPLVItem
            Get
                Return TryCast(MyBase.Item(Key), FTPLVItem)
            End Get
        End Property

        ''' <summary>
        ''' Text comes from the caller, not from ftpProps; the props are attached after the item is
        ''' already in the list.
        ''' </summary>
        Public Function AddFTPItem(ByVal text As String, ByVal ftpProps As FTPProps) As FTPLVItem
            Dim Ret As FTPLVItem = CType(Add(text), FTPLVItem)
            Ret.FTPProps = ftpProps
            Return Ret
        End Function
        Public Function AddFTPItem(ByVal ftpProps As FTPProps) As FTPLVItem
            ' The constructor derives Text and Name from the props; the item goes in through the
            ' base Add(ListViewItem), and the property set repeats the constructor's assignment.
            Dim Ret As FTPLVItem = New FTPLVItem(ftpProps)
            Add(Ret)
            Ret.FTPProps = ftpProps
            Return Ret
        End Function
        Public Function AddFTPItem(ByVal Key As String, ByVal text As String, ByVal ImageIndex As Integer, ByVal ftpProps As FTPProps) As FTPLVItem
            Dim Ret As FTPLVItem = TryCast(Add(Key, text, ImageIndex), FTPLVItem)
            Ret.FTPProps = ftpProps
            Return Ret
        End Function
        Public Function AddFTPItem(ByVal Key As String, ByVal text As String, ByVal ftpProps As FTPProps) As FTPLVItem
            Dim Ret As FTPLVItem = TryCast(Add(Key, text, -1), FTPLVItem)
            Ret.FTPProps = ftpProps
            Return Ret
        End Function
    End Class

    ''' <summary>
    ''' Items keyed by Name; adding two items with the same Name makes KeyedCollection raise
    ''' ArgumentException.
    ''' </summary>
    Public Class clsColFTPLVItems
        Inherits KeyedCollection(Of String, FTPLVItem)
        Public blnCut As Boolean


        Protected Overrides Function GetKeyForItem(ByVal item As FTPLVItem) As String
            Return item.Name
        End Function

        ''' <summary>
        ''' Bubble sort on Name that swaps neighbours in place and repeats passes until one makes no
        ''' swap; ascending b,a,c becomes a,b,c in the first pass and the second pass ends the loop.
        ''' </summary>
        Public Sub Sort(ByVal sort As Windows.Forms.SortOrder)
            Dim blnChg As Boolean
            Dim i As Integer
            Dim FTPItem As FTPLVItem
            Do
                blnChg = False
                For i = 1 To Items.Count - 1
                    ' Ascending with a smaller current name falls through to the swap; descending
                    ' swaps only when the current name is larger; any other order, None included,
                    ' always continues, so it ends after one pass unchanged.
                    If sort = System.Windows.Forms.SortOrder.Ascending AndAlso Items(i).Name < Items(i - 1).Name Then
                    ElseIf sort <> System.Windows.Forms.SortOrder.Descending OrElse Items(i).Name <= Items(i - 1).Name Then
                        Continue For
                    End If
                    FTPItem = Items(i - 1)
                    Items(i - 1) = Items(i)
                    Items(i) = FTPItem
                    blnChg = True
                Next
            Loop Until Not blnChg
        End Sub
    End Class
    Public Delegate Sub DeleteLVItemsEventHandler(ByVal Sender As Object, ByVal e As System.EventArgs)
    Public Delegate Sub EnableMenusEventHandler(ByVal Sender As Object, ByVal e As EnableMenusEventArgs)
    ''' <summary>
    ''' The image variant takes the image ByRef, so its target can replace the caller's reference.
    ''' </summary>
    Public Delegate Function InsertFTPLVItemCallback(ByVal ftpProps As FTPProps, ByVal Sort As Boolean) As System.Windows.Forms.ListViewItem
    Public Delegate Function InsertFTPLVItemImgCallback(ByRef I As System.Drawing.Image, ByVal ftpProps As FTPProps, ByVal Sort As Boolean) As System.Windows.Forms.ListViewItem
    Public Delegate Sub LoadingFTPFolderEventHandler(ByVal sender As Object, ByVal e As FTPLoadingEventArgs)
    Public Delegate Function UpdateFTPLVItemCallBack(ByVal FTPProps As FTPProps, ByVal OldF As String) As System.Windows.Forms.ListViewItem

    Public Class FTPLoadingEventArgs : Inherits EventArgs
        Public FTPProps As clsFTPWebDav.FTPProps
        Public Sub New(ByVal FTPProps As clsFTPWebDav.FTPProps)
            Me.FTPProps = FTPProps
        End Sub
    End Class
End Class
