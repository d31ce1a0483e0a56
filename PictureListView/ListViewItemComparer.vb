Imports LibBrabeTro

Public Class ListViewItemComparer
    Implements IComparer
    Protected col As Integer
    Protected lv As ListView


    ''' <summary>
    ''' lv stays unset here, but Compare reads lv.Sorting first, so lv must be assigned before
    ''' sorting.
    ''' </summary>
    Public Sub New()
        col = 0
    End Sub

    Public Sub New(ByVal column As Integer, ByRef Listview As ListView)
        col = column
        lv = Listview
    End Sub

    Public Overridable Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        'Do not sort if LV Columns have no sort order
        If lv.Sorting = SortOrder.None Then Return 0

        Dim returnVal As Integer

        Dim x1 As System.Windows.Forms.ListViewItem
        Dim y1 As System.Windows.Forms.ListViewItem
        x1 = CType(x, System.Windows.Forms.ListViewItem)
        y1 = CType(y, System.Windows.Forms.ListViewItem)

        ' The business-rule result still applies when the sort column has no subitem on one of
        ' the items.
        returnVal = compareLVSpecial(x1, y1)

        'if col value greater than number of subitems, it has no tag data to sort by
        If col > x1.SubItems.Count - 1 OrElse col > y1.SubItems.Count - 1 Then Return returnVal

        If returnVal = 0 Then
            Select Case col
                Case 0
                    'compare text in subitem
                    returnVal = String.Compare(x1.SubItems(col).Text, y1.SubItems(col).Text)
                Case 1
                    'compare filesize
                    Dim x2 As Long = CType(x1.SubItems(col).Tag, Long)
                    Dim y2 As Long = CType(y1.SubItems(col).Tag, Long)
                    returnVal = x2.CompareTo(y2)
                Case 2, 3, 4
                    'compare dates
                    Try
                        ' If a Tag cannot be cast to Date, the exception is swallowed and both
                        ' items count as equal.
                        Dim x2 As Date = CType(x1.SubItems(col).Tag, Date)
                        Dim y2 As Date = CType(y1.SubItems(col).Tag, Date)
                        returnVal = x2.CompareTo(y2)
                    Catch
                        ''nothing
                    End Try
                Case 5
                    'compare image size
                    Dim x2 As Size = CType(x1.SubItems(col).Tag, Size)
                    Dim y2 As Size = CType(y1.SubItems(col).Tag, Size)
                    ' Sizes are compared by pixel area, so a 100x50 image (5000) sorts after a
                    ' 70x70 one (4900).
                    returnVal = (x2.Width * x2.Height).CompareTo(y2.Width * y2.Height)
            End Select
        Else
            ' Business-rule results return here, before the direction flip, so checked,
            ' unsaved and folder items keep their place in both ascending and descending
            ' order.
            Return returnVal
        End If

        If lv.Sorting = SortOrder.Descending Then
            returnVal = -returnVal
        ElseIf lv.Sorting = SortOrder.None Then
            returnVal = 0
        End If
        Return returnVal
    End Function

    ''' <summary>
    ''' The first item's ListView must be a ucPictureListview, or the cast fails.
    ''' </summary>
    Private Function compareLVSpecial(ByVal LVitem1 As System.Windows.Forms.ListViewItem, ByVal LVitem2 As System.Windows.Forms.ListViewItem) As Integer
        'this function handles general (buisness rule) sorting
        Dim ucLV As ucPictureListview = CType(LVitem1.ListView, ucPictureListview)

        ' Image indexes 0 and 1 mark folders and busy pictures. When both items are pictures
        ' already in the list, this block decides the order by itself, except in folder
        ' preview mode.
        If LVitem1.ImageIndex <> 0 AndAlso _
           LVitem2.ImageIndex <> 0 AndAlso _
           LVitem1.ImageIndex <> 1 AndAlso _
           LVitem2.ImageIndex <> 1 AndAlso _
           LVitem1.Index >= 0 AndAlso LVitem2.Index >= 0 Then
            'these are both pictures:
            If ucLV.ShowSubFolders AndAlso ucLV.FolderPreview AndAlso _
               (CType(LVitem1.Tag, LVItemProps).isFolder OrElse CType(LVitem2.Tag, LVItemProps).isFolder) Then
                'don't sort folders against pictures when in folder file view mode
            Else
                'sort by checked items on top
                If LVitem1.Checked AndAlso Not (LVitem2.Checked) Then
                    Return -1
                ElseIf LVitem2.Checked AndAlso Not (LVitem1.Checked) Then
                    Return 1
                End If
                ' Unsaved items are matched by item Name, not by Index.
                If ucLV.colUnsavedItems.Count > 0 Then
                    If ucLV.colUnsavedItems.Contains(LVitem1.Name) AndAlso Not (ucLV.colUnsavedItems.Contains(LVitem2.Name)) Then
                        Return -1
                    ElseIf Not (ucLV.colUnsavedItems.Contains(LVitem1.Name)) AndAlso ucLV.colUnsavedItems.Contains(LVitem2.Name) Then
                        Return 1
                    Else
                        Return 0
                    End If
                Else
                    Return 0
                End If
            End If
        End If

        ' Two folders are not ordered by this rule: the sort column orders them.
        If CType(LVitem1.Tag, LVItemProps).isFolder AndAlso CType(LVitem2.Tag, LVItemProps).isFolder Then Return 0

        ' Folders and busy items go ahead of pictures still loading and of items with no
        ' image.
        If LVitem1.ImageIndex = 0 OrElse _
           LVitem1.ImageIndex = 1 OrElse _
           CType(LVitem1.Tag, LVItemProps).isFolder Then
            'item 1 either folder, buzy pic, or obj
            If LVitem2.ImageIndex > 1 AndAlso _
               Not (CType(LVitem2.Tag, LVItemProps).isFolder) Then
                'item 2 an obj in the process of loading
                Return -1
            ElseIf LVitem2.ImageIndex < 0 Then
                Return -1
            End If
        End If

        If LVitem2.ImageIndex = 0 OrElse _
           LVitem2.ImageIndex = 1 OrElse _
           CType(LVitem2.Tag, LVItemProps).isFolder Then
            'item 2 either folder, buzy pic, or obj
            If LVitem1.ImageIndex < 0 OrElse _
              (LVitem1.ImageIndex > 1 AndAlso _
              Not (CType(LVitem1.Tag, LVItemProps).isFolder)) Then
                'item 1 an obj in the process of loading
                Return 1
            End If
        End If

        Return 0
    End Function
End Class
