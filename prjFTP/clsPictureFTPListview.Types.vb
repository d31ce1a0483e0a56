' Defines the nested types and context-menu handling of clsPictureFTPListview. FTPLVItem is a
' ListViewItem that carries an FTPProps and takes its text, name and detail sub-items from it.
' FTPLVItemCol makes every Add and Insert build an FTPLVItem, so the typed indexers and AddFTPItem
' can cast the result. clsColFTPLVItems is a keyed set of FTPLVItems, and its type is one of the
' clipboard formats the menu-opening handler tests. That handler first merges the edit menu into
' this menu, then sets Paste from the clipboard and the other item commands from _SelLVItem.
Imports PictureListView
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports LibBrabeTro
Imports LibBrabeTro.clsClassHelper
Imports System.Runtime.Serialization
Imports System.Collections.ObjectModel
 

Partial Public Class clsPictureFTPListview
  Inherits ucPictureListview


#Region " Globals "
#End Region 'Globals

#Region " Component "


#Region " Events "
  ''' <summary>
  ''' Carries the FTPProps of the folder being loaded, as a public field set once by the
  ''' constructor.
  ''' </summary>
  Public Class FTPLoadingEventArgs
    Inherits EventArgs
    Public FTPProps As LibBrabeTro.clsFTPWebDav.FTPProps
    Public Sub New(ByVal FTPProps As LibBrabeTro.clsFTPWebDav.FTPProps)
      Me.FTPProps = FTPProps
    End Sub

  End Class

  ''' <summary>
  ''' The single flag tells handlers whether to switch the menus on or off.
  ''' </summary>
  Public Class EnableMenusEventArgs
    Inherits EventArgs
    Public enable As Boolean
    Public Sub New(ByVal enable As Boolean)
      Me.enable = enable
    End Sub

  End Class
#End Region 'Events

#Region " Enumes "
  ''' <summary>
  ''' undefined is listed first, so a variable that is never assigned holds it (value 0).
  ''' </summary>
  Enum EnumcMnuInsert
    undefined
    cancel
    before
    after
  End Enum
#End Region 'Enums

#Region " Delegates "
  Public Delegate Sub DeleteLVItemsEventHandler(ByVal Sender As System.Object, ByVal e As EventArgs)
  Public Delegate Sub LoadingFTPFolderEventHandler(ByVal sender As Object, ByVal e As FTPLoadingEventArgs)
  Public Delegate Sub EnableMenusEventHandler(Sender As Object, e As EnableMenusEventArgs)
  ''' <summary>
  ''' A ByRef Image parameter means any Image the target assigns is seen by the caller after the
  ''' call returns.
  ''' </summary>
  Public Delegate Function InsertFTPLVItemCallback(ByVal ftpProps As clsFTPWebDav.FTPProps, ByVal Sort As Boolean) As ListViewItem
  Public Delegate Function InsertFTPLVItemImgCallback(ByRef I As Image, ByVal ftpProps As clsFTPWebDav.FTPProps, ByVal Sort As Boolean) As ListViewItem
  Public Delegate Function UpdateFTPLVItemCallBack(ByVal FTPProps As clsFTPWebDav.FTPProps, ByVal OldF As String) As ListViewItem
#End Region 'Delegates
#End Region 'Component

  

#Region " LVItems "
#Region " FTPLVItems "

  ''' <summary>
  ''' Each item owns one FTPProps. The constructors that take it derive Text and Name from it, and
  ''' UpdateFromFTPProps fills the detail columns from it later.
  ''' </summary>
  Public Class FTPLVItem

    Inherits ListViewItem
    'Delegates
    Public Delegate Sub UpdateFromFTPPropsCallBack()

    Private _FTPProps As clsFTPWebDav.FTPProps = Nothing
    ''' <summary>
    ''' The getter never returns Nothing. Reading it while the field is empty creates a default
    ''' FTPProps and keeps it.
    ''' </summary>
    Public Property FTPProps As clsFTPWebDav.FTPProps
      Get
        If _FTPProps Is Nothing Then
          _FTPProps = New clsFTPWebDav.FTPProps
        End If
        Return _FTPProps

      End Get
      Set(value As clsFTPWebDav.FTPProps)
        _FTPProps = value

      End Set
    End Property

    Public Overrides Function Clone() As Object
      ' This override copies the base ListViewItem state and gives the clone the same FTPProps.
      Dim Item As FTPLVItem = CType(MyBase.Clone(), FTPLVItem)
      ' Reads the field, not the property, so cloning never creates an FTPProps on the source
      ' item. The clone's getter still creates one lazily if none was set.
      Item.FTPProps = _FTPProps
      Return Item
    End Function

    Public Overrides Sub Remove()
      MyBase.Remove()
    End Sub


#Region " Constructors "
    Public Sub New()

    End Sub
    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As StreamingContext)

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

    Public Sub New(ByVal Text As String, ByVal Group As ListViewGroup)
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

    Public Sub New(ByVal Items() As String, ByVal ImageIndex As Integer, ByVal foreColor As System.Drawing.Color, ByVal BackColor As System.Drawing.Color, ByVal Font As System.Drawing.Font, ByVal group As ListViewGroup)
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

    Public Sub New(ByVal Text As String, ByVal ImageKey As String, ByVal group As ListViewGroup)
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

    ''' <summary>
    ''' ftpProps and its Credentials must not be Nothing, because both are read without checks. Text
    ''' takes the first available of extFileInfo.Name, File and Folder, and otherwise falls back to
    ''' the last path segment of ServerUri.
    ''' </summary>
    Public Sub New(ftpProps As clsFTPWebDav.FTPProps)
      _FTPProps = ftpProps
      If _FTPProps.extFileInfo IsNot Nothing Then
        MyBase.Text = _FTPProps.extFileInfo.Name
      Else
        If Not String.IsNullOrEmpty(_FTPProps.File) Then
          MyBase.Text = _FTPProps.File

        ElseIf Not String.IsNullOrEmpty(_FTPProps.Folder) Then
          MyBase.Text = _FTPProps.Folder

        Else
          If ftpProps.ServerUri.ToString.LastIndexOf("/") <> -1 Then
            MyBase.Text = _FTPProps.ServerUri.ToString.Substring(ftpProps.ServerUri.ToString.LastIndexOf("/") + 1)
          Else
            MyBase.Text = _FTPProps.ServerUri.ToString
          End If
        End If
      End If

      MyBase.Name = _FTPProps.Credentials.UserName & "@" & _FTPProps.FullUri.ToString

    End Sub

    ''' <summary>
    ''' The item must already belong to a ListView, because ListView is read straight away. From a
    ''' worker thread the call re-enters itself on the UI thread through a synchronous Invoke, so
    ''' the sub-items are only ever written on that thread.
    ''' </summary>
    Public Sub UpdateFromFTPProps()
      ClsGlobal.gStatus = "clsPictureFTPListview.UpdateFromPictureRow Start"

      If MyBase.ListView.InvokeRequired Then

        Dim d As New UpdateFromFTPPropsCallBack(AddressOf UpdateFromFTPProps)
        MyBase.ListView.Invoke(d)
      Else
        ' Sub-items 1, 2, 3 and 5 are written below, so items with fewer than six columns are left
        ' untouched, Text included.
        If MyBase.SubItems.Count < 6 Then
          Exit Sub
        End If


        MyBase.Text = _FTPProps.FullUri.ToString


        ' A missing extFileInfo counts as size 0. A negative size skips the size column and leaves
        ' its previous text and Tag in place.
        Dim _size As Long = If(_FTPProps.extFileInfo Is Nothing, 0, _FTPProps.extFileInfo.Size)

        If _size < 0 Then
          GoTo eSizes
        End If

        With MyBase.SubItems(1)

          ' Sizes strictly above 1048576 bytes are shown in MB, and the rest in KB. For example,
          ' 2621440 gives "2.5MB", 1536 gives "1.5KB", and exactly 1048576 gives "1,024.0KB".
          If _size > 1048576.0 Then
            .Text = (_size / 1048576.0).ToString("#,###.0\M\B")
          Else
            .Text = (_size / 1024).ToString("#,###.0\K\B")
          End If

          ' The raw byte count goes into the Tag, so sorting by this column can compare numbers
          ' rather than formatted text.
          .Tag = _size
        End With

eSizes:
        With MyBase.SubItems(2)
          .Text = ""
          .Tag = 0
        End With

        With MyBase.SubItems(3)
          ' Without extFileInfo the date column is emptied and its Tag set to Nothing.
          .Text = If(_FTPProps.extFileInfo IsNot Nothing, _FTPProps.extFileInfo.Date, "")
          .Tag = If(_FTPProps.extFileInfo IsNot Nothing, _FTPProps.extFileInfo.Date, Nothing)
        End With

        ' Column 5 is always reset to "0X0" with a zero Size tag. No dimensions are read from the
        ' FTP data.
        MyBase.SubItems(5).Text = 0 & "X" & 0
        MyBase.SubItems(5).Tag = New Size(0, 0)

      End If


    End Sub

#End Region 'Constructors
  End Class
#End Region 'FTPLVItems


#Region " FTPLVItemCol "
    ''' <summary>
    ''' Every Add and Insert override wraps its arguments in a new FTPLVItem. That keeps the TryCast
    ''' calls in the indexers and AddFTPItem from returning Nothing for items added through this
    ''' collection.
    ''' </summary>
    Public Class FTPLVItemCol
    Inherits ListView.ListViewItemCollection
    Public Sub New(ByVal owner As ListView)
      MyBase.New(owner)
    End Sub

    Public Overrides Function Add(ByVal text As String) As ListViewItem
      Dim Item As ListViewItem = New FTPLVItem(text)
      MyBase.Add(Item)

      Return Item

    End Function

    Public Overrides Function Add(ByVal key As String, ByVal text As String, ByVal imageIndex As Integer) As ListViewItem
      Dim Item As ListViewItem = New FTPLVItem(text, imageIndex)
      Item.Name = key
      Return MyBase.Add(Item)

    End Function

    Public Overrides Overloads Function Add(ByVal text As String, ByVal imageIndex As Integer) As ListViewItem
      Dim Item As ListViewItem = New FTPLVItem(text, imageIndex)
      Return MyBase.Add(Item)

    End Function

    Public Overrides Function Add(ByVal text As String, ByVal imageKey As String) As ListViewItem
      Dim Item As ListViewItem = New FTPLVItem(text, imageKey)
      MyBase.Add(Item)

      Return Item

    End Function

    Public Overrides Function Add(ByVal key As String, ByVal text As String, ByVal imageKey As String) As ListViewItem
      Dim Item As ListViewItem = New FTPLVItem(text, imageKey)
      Item.Name = key
      MyBase.Add(Item)
      Return Item

    End Function

    Public Overrides Function Insert(ByVal index As Integer, ByVal key As String, ByVal text As String, ByVal imageIndex As Integer) As ListViewItem
      Dim Item As ListViewItem = New FTPLVItem(text, imageIndex)
      Item.Name = key
      MyBase.Insert(index, Item)
      Return Item
    End Function
    Public Overrides Sub Remove(item As ListViewItem)
      MyBase.Remove(item)
    End Sub

    ''' <summary>
    ''' Returns Nothing, rather than throwing, when the item at that position is a plain
    ''' ListViewItem.
    ''' </summary>
    Default Public Shadows Property FTPItem(ByVal index As Integer) As FTPLVItem
      Get
        Return TryCast(Me.Item(index), FTPLVItem)
      End Get
      Set(value As FTPLVItem)
        MyBase.Item(index) = value
      End Set
    End Property

    Default Shadows ReadOnly Property FTPItem(ByVal Key As String) As FTPLVItem
      Get
        Return TryCast(Me.Item(Key), FTPLVItem)
      End Get
    End Property

    Public Function AddFTPItem(ByVal text As String, ByVal ftpProps As clsFTPWebDav.FTPProps) As FTPLVItem
      ' Me.Add(text) dispatches to the override above, so the cast always yields an FTPLVItem
      ' here.
      Dim Item As FTPLVItem = TryCast(Me.Add(text), FTPLVItem)
      Item.FTPProps = ftpProps
      Return Item
    End Function

    Public Function AddFTPItem(ftpProps As clsFTPWebDav.FTPProps) As FTPLVItem

      ' The FTPProps constructor sets Text and Name before the item is added. The later assignment
      ' stores the same instance again.
      Dim Item As FTPLVItem = New FTPLVItem(ftpProps)
      Me.Add(Item)
      Item.FTPProps = ftpProps
      Return Item

    End Function

    Public Function AddFTPItem(ByVal Key As String, ByVal text As String, ByVal ImageIndex As Integer, ByVal ftpProps As clsFTPWebDav.FTPProps) As FTPLVItem
      Dim Item As FTPLVItem = TryCast(Me.Add(Key, text, ImageIndex), FTPLVItem)
      Item.FTPProps = ftpProps
      Return Item
    End Function

    Public Function AddFTPItem(ByVal Key As String, ByVal text As String, ByVal ftpProps As clsFTPWebDav.FTPProps) As FTPLVItem
      ' An image index of -1 leaves the item without an image.
      Dim Item As FTPLVItem = TryCast(Me.Add(Key, text, -1), FTPLVItem)
      Item.FTPProps = ftpProps
      Return Item
    End Function

  End Class
#End Region 'FTPLVItemCol

#Region " FTPLVItemColl "
  ''' <summary>
  ''' Items are keyed by their Name, so adding a second item with a name already present throws
  ''' ArgumentException.
  ''' </summary>
  Public Class clsColFTPLVItems
    Inherits KeyedCollection(Of String, FTPLVItem)
    Public blnCut As Boolean


    Public Sub New()
      MyBase.New()

    End Sub

    Protected Overrides Function GetKeyForItem(ByVal item As FTPLVItem) As String
      Return item.Name
    End Function

    ''' <summary>
    ''' Runs a bubble sort on Name using VB string operators, so the order follows the Option
    ''' Compare setting. Passes repeat until one makes no swap. For example, B,A,C ascending becomes
    ''' A,B,C on pass one and stops after pass two. SortOrder.None swaps nothing, so it ends after a
    ''' single pass.
    ''' </summary>
    Public Sub Sort(ByVal sort As SortOrder)

      Dim flgchange As Boolean
      Dim li As FTPLVItem

      Do
        flgchange = False
        For i As Integer = 1 To Me.Items.Count - 1
          If sort = SortOrder.Ascending Then
            If Me.Items(i).Name >= Me.Items(i - 1).Name Then Continue For
          ElseIf sort = SortOrder.Descending Then
            If Me.Items(i).Name <= Me.Items(i - 1).Name Then Continue For
          Else
            Continue For
          End If
          li = Me.Items(i - 1)
          ' Writes go straight to the inner list and bypass SetItem. The key lookup is not
          ' rebuilt, and it stays valid because only the positions change, not the items.
          Me.Items(i - 1) = Me.Items(i)
          Me.Items(i) = li
          flgchange = True
        Next
      Loop While flgchange
    End Sub


  End Class
#End Region 'FTPLVItemColl
#End Region 'LVItems


#Region " FTP Clipboard data "
#End Region 'FTP Clipboard Data



#Region " Menus "
  ''' <summary>
  ''' Shadows hides the members of the same name on ucPictureListview, so the Handles clauses in
  ''' this class bind to these fields.
  ''' </summary>
  Friend Shadows WithEvents CMnuPPFTPListview As System.Windows.Forms.ContextMenuStrip
  Friend Shadows WithEvents CMnuCopy As System.Windows.Forms.ToolStripMenuItem
  Friend Shadows WithEvents CMnuCut As System.Windows.Forms.ToolStripMenuItem
  Friend Shadows WithEvents cMnuDelete As System.Windows.Forms.ToolStripMenuItem
  Friend Shadows WithEvents CMnuPaste As System.Windows.Forms.ToolStripMenuItem
  Friend Shadows WithEvents cmnuUpdate As System.Windows.Forms.ToolStripMenuItem
  Friend Shadows WithEvents cmnuProperties As System.Windows.Forms.ToolStripMenuItem



  ''' <summary>
  ''' Runs in a fixed order: merge menus, then decide Paste from the clipboard, then decide the item
  ''' commands from the current selection.
  ''' </summary>
  Private Sub CMnuPPFTPListview_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CMnuPPFTPListview.Opening
    ClsGlobal.gStatus = "clsPictureFTPListview.CmnuPPDataListview_Opening Start"

    'merge menus
    If Not _EditMenu Is Nothing Then
      ' Items are merged only when an earlier context menu was recorded. On the first opening,
      ' this menu is simply recorded as the selected one.
      If Not ClsGlobal.SelectedContextMenu Is Nothing Then
        ClsGlobal.gStatus = "clsPictureFTPListview.CmnuPPDataListview_Opening InitCMenu"
        ClsGlobal.InitCMenu(_EditMenu.DropDownItems, ClsGlobal.SelectedContextMenu.Items)
      End If

      'MUST do this BEFORE enabling and disabling items!
      ClsGlobal.SelectedContextMenu = CMnuPPFTPListview

    End If

    'Enable paste if so
    ClsGlobal.gStatus = "clsPictureFTPListview.CmnuPPDataListview_Opening EnableMenus Paste"
    Try
      ' Paste is offered for an internal clsColFTPLVItems, dropped files, FTPProps stored under
      ' its type-name format, or an image.
      If Not Clipboard.GetDataObject Is Nothing AndAlso Clipboard.GetDataObject.GetDataPresent(GetType(clsColFTPLVItems)) Then
        'internal
        CMnuPaste.Enabled = True
      ElseIf Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) OrElse
        Clipboard.GetDataObject.GetDataPresent(GetType(clsFTPWebDav.FTPProps).ToString, True) OrElse
        Clipboard.ContainsImage Then
        CMnuPaste.Enabled = True
      Else
        CMnuPaste.Enabled = False
      End If

    Catch ex As Exception
      ' Any clipboard exception, including one from the ElseIf when GetDataObject is Nothing, ends
      ' here and leaves Paste disabled. A failure while logging is swallowed so the menu still
      ' opens.
      Try
        ClsGlobal.gLog.WriteException(ex)
      Catch
      End Try
      CMnuPaste.Enabled = False

    End Try

    'Enable others if an FTPLVItem is selected
		ClsGlobal.gStatus = "clsPictureFTPListview.CmnuPPDataListview_Opening EnableMenus Other"
		' The five item commands switch together. They are enabled only when the selection is an
		' FTPLVItem.
		If _SelLVItem Is Nothing OrElse Not TypeOf _SelLVItem Is FTPLVItem Then
			CMnuCut.Enabled = False
			CMnuCopy.Enabled = False
			cMnuDelete.Enabled = False
			cmnuProperties.Enabled = False
			cmnuUpdate.Enabled = False
		Else
			CMnuCut.Enabled = True
			CMnuCopy.Enabled = True
			cMnuDelete.Enabled = True
			cmnuProperties.Enabled = True
			cmnuUpdate.Enabled = True
		End If


	End Sub

#Region " cMenus "
	Private Sub cmnuNewFolder_Click(sender As Object, e As EventArgs) Handles cmnuNewFolder.Click
		tvFTP.CMnuAddFolder_Click(sender, e)

	End Sub

#Region " Properties "
	Private Sub cmnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuProperties.Click
		' Shows the item's full URI. In debug mode it also shows the name of its file type, and
		' any exception from that lookup, such as a missing extFileInfo, is reported in a message
		' box instead of being raised.
		If Not SelLVItem Is Nothing AndAlso TypeOf SelLVItem Is prjFTP.clsPictureFTPListview.FTPLVItem Then
			MsgBox(CType(SelLVItem, prjFTP.clsPictureFTPListview.FTPLVItem).FTPProps.FullUri.ToString,,)
			If ClsGlobal.gDebug Then
				Try
					MsgBox([Enum].GetName(GetType(clsFTPWebDav.ExtFileInfo.ExtFileType), CType(SelLVItem, prjFTP.clsPictureFTPListview.FTPLVItem).FTPProps.extFileInfo.FileType))
				Catch ex As Exception
					MsgBox(ex.Message,)
				End Try
			End If

		End If
  End Sub
#End Region 'Properties
#End Region 'cMenus


#End Region 'Menus

End Class
