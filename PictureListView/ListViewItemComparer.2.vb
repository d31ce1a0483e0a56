Imports LibBrabeTro

Public Class ListViewItemComparer
    Implements IComparer
    Protected col As Integer
    Protected lv As ListView

    Public Sub New()
        col = 0
    End Sub

    Public Sub New(ByVal column As Integer, ByRef Listview As ListView)
        col = column
        lv = Listview
    End Sub

    Public Overridable Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        'Use the imageindex.
        'If we are sorting on image only then group files by ascending image index.
        If lv.Sorting = SortOrder.None Then
            Return 0
        End If
        Dim returnVal As Integer

        Dim LVItem1 As ListViewItem = CType(x, ListViewItem)
        Dim LVitem2 As ListViewItem = CType(y, ListViewItem)
        returnVal = Me.compareLVSpecial(LVItem1, LVitem2)
        ' If either item lacks the sort column, only the grouping decides the order.
        If col > LVItem1.SubItems.Count - 1 OrElse col > LVitem2.SubItems.Count - 1 Then
            Return returnVal
        End If
        If returnVal = 0 Then
            Select Case col
                Case 0
                    returnVal = String.Compare(LVItem1.SubItems(col).Text, LVitem2.SubItems(col).Text)
                Case 1
                    ' Size is read from the Tag rather than the shown text, so the numbers
                    ' compare numerically.
                    Dim FSZ As Long = CLng(LVItem1.SubItems(col).Tag)
                    Dim FSZ2 As Long = CLng(LVitem2.SubItems(col).Tag)
                    returnVal = FSZ.CompareTo(FSZ2)
                Case 2, 3, 4
                    ' If either Tag is not a date, returnVal stays 0 and the pair counts as
                    ' equal.
                    Try 'There may be an exception here. We will just ignore it. This happens when the user is still looking for a directory.
                        Dim fDT As Date = CDate(LVItem1.SubItems(col).Tag)
                        Dim fDT2 As Date = CDate(LVitem2.SubItems(col).Tag)
                        returnVal = fDT.CompareTo(fDT2)
                    Catch
                    End Try
                Case 5 'We do picture size here now so that we can derive the size from the subitem.
                    Dim s1 As Size = CType(LVItem1.SubItems(col).Tag, Size)
                    Dim s2 As Size = CType(LVitem2.SubItems(col).Tag, Size)
                    ' Pictures compare by pixel area, for example 640x480 gives 307200.
                    returnVal = CInt(s1.Width * s1.Height).CompareTo(CInt(s2.Width * s2.Height))
            End Select
        Else 'if the returnvalue is not zero then the items are already ordered and we can return. There is no need to continue.
            ' The grouping result is returned before the descending flip, so folders, checked
            ' and unsaved items keep their place in both sort orders.
            Return returnVal
        End If
        'Determine whether the sort order is descending.
        If lv.Sorting = SortOrder.Descending Then
            'Invert the value returned by the comparison.
            returnVal *= -1
        Else
            If lv.Sorting = SortOrder.None Then returnVal = 0
        End If

        Return returnVal

    End Function

    'Do special compare based on the Image Index and Any other derived properties for LVItems.
#Region "CompareItemList"
    Private Function compareLVSpecial(ByVal LVitem1 As ListViewItem, ByVal LVitem2 As ListViewItem) As Integer
        'These are used to force certain elements to sort to the top or the bottom.
        'The purpose of this special sorting is to separate files from picture files and folders.
        Dim theList As ucPictureListview = CType(LVitem1.ListView, ucPictureListview)
        ' Only two pictures already in the list (Index >= 0) are grouped by checked and
        ' unsaved state; folders and special files go to the folder grouping below.
        If LVitem1.ImageIndex <> ListImages.Folder AndAlso LVitem2.ImageIndex <> ListImages.Folder AndAlso _
        LVitem1.ImageIndex <> ListImages.SpecialFile AndAlso LVitem2.ImageIndex <> ListImages.SpecialFile AndAlso _
        LVitem1.Index >= 0 AndAlso LVitem2.Index >= 0 Then
            If theList.ShowSubFolders AndAlso theList.FolderPreview Then
                ' With subfolder previews on, a picture row can stand for a folder; such pairs
                ' skip the checked and unsaved grouping.
                If CType(LVitem1.Tag, LVItemProps).isFolder OrElse CType(LVitem2.Tag, LVItemProps).isFolder Then GoTo g
            End If
            ' Checked pictures come before unchecked ones, and then pictures named in
            ' colUnsavedItems come before the rest.
            If LVitem1.Checked AndAlso LVitem2.Checked = False Then Return -1 'LVItem1 goes at the top
            If LVitem2.Checked AndAlso LVitem1.Checked = False Then Return 1 'LVItem2 goes at the top
            'if we are here then both LVItems are checked or both are not checked.
            If theList.colUnsavedItems.Count > 0 Then
                If theList.colUnsavedItems.Contains(LVitem1.Name) AndAlso theList.colUnsavedItems.Contains(LVitem2.Name) = False Then
                    Return -1
                ElseIf theList.colUnsavedItems.Contains(LVitem1.Name) = False AndAlso theList.colUnsavedItems.Contains(LVitem2.Name) Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If
g:
        If (LVitem1.ImageIndex = ListImages.Folder OrElse LVitem1.ImageIndex = ListImages.SpecialFile OrElse CType(LVitem1.Tag, LVItemProps).isFolder = True) Then
            ' Item2 counts as an ordinary entry when its image index is above SpecialFile or
            ' below zero, so the folder or special file goes first.
            If (LVitem2.ImageIndex > ListImages.SpecialFile AndAlso CType(LVitem2.Tag, LVItemProps).isFolder = False) OrElse LVitem2.ImageIndex < 0 Then
                Return -1 'LVItem1 goes before LVItem2
            End If
        End If
        If LVitem2.ImageIndex = ListImages.Folder OrElse LVitem2.ImageIndex = ListImages.SpecialFile OrElse CType(LVitem2.Tag, LVItemProps).isFolder = True Then
            If LVitem1.ImageIndex < 0 OrElse (LVitem1.ImageIndex > ListImages.SpecialFile AndAlso CType(LVitem1.Tag, LVItemProps).isFolder = False) Then
                'LVItem2 goes before LVItem1
                Return 1
            End If
        End If
        ' Two folders, two special files or two ordinary entries tie here, so the sort column
        ' decides.
        Return 0 'The items are equal
    End Function
#End Region
End Class
