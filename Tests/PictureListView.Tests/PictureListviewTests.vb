' Drives the picture list control against a temporary folder holding three generated JPEGs and a
' subfolder with a fourth, inside a form that is shown before each test. The test framework builds
' a new instance for each test, so the constructor recreates the folder, form and control every
' time and Dispose removes them. Tests load a folder through Load, find items by full path through
' Item, then call the control's load, sort, check, label-edit, save, drop and disk-update entry
' points. They assert on item names, image indexes, subitem texts and background colors. Drop
' tests call ChooseFromMenu before Drop, because the drop waits for a choice in the copy/move
' menu.
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>Reaches the protected drop handler and copy/move menu, as the control's own events do.</summary>
Public Class TestListview
    Inherits ucPictureListview
    Public Sub Drop(ByVal e As DragEventArgs)
        Listview_DragDrop(Me, e)
    End Sub
    ''' <summary>
    ''' ChooseFromMenu clicks an entry of this menu by index while the drop handler waits for a
    ''' choice.
    ''' </summary>
    Public ReadOnly Property CopyMoveMenu As ContextMenuStrip
        Get
            Return cmnuCopyMove
        End Get
    End Property
End Class

''' <summary>Jobs of the thumbnail list on a folder of made-up JPEG files in a form under Xvfb.</summary>
Public Class PictureListviewTests
    Implements IDisposable

    ''' <summary>
    ''' The "N" format gives 32 hex digits without dashes, so each instance works in a folder of its
    ''' own.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "plv" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Frm As New Form With {.Width = 900, .Height = 700}
    Private ReadOnly LV As New TestListview With {.Dock = DockStyle.Fill}

    Public Sub New()
        ' CreateDirectory makes Dir and sub in one call.
        Directory.CreateDirectory(Path.Combine(Dir, "sub"))
        ' The pixel counts are 1200 for b, 120000 for a and 4800 for c, which matches the
        ' ascending order b, c, a that the size sort expects; the creation order b, a, c differs
        ' from the name order.
        MakeJpeg(Path.Combine(Dir, "b.jpg"), 40, 30, Color.Green)
        MakeJpeg(Path.Combine(Dir, "a.jpg"), 400, 300, Color.Blue)
        MakeJpeg(Path.Combine(Dir, "c.jpg"), 60, 80, Color.Yellow)
        ' The red picture inside sub is what the folder preview test looks for.
        MakeJpeg(Path.Combine(Dir, "sub", "d.jpg"), 50, 50, Color.Red)
        ' Undo is shared across instances; the rename tests read its last entry, and one of them
        ' expects it to be empty.
        Undo.Clear()
        gNoMsgBox = True
        ' The host program hands in its application object; the drop menu's wait pumps through it.
        If gApplication Is Nothing Then gApplication = New ApplicationServices.WindowsFormsApplicationBase()
        ' Later assertions expect thumbnails of this 64-pixel width.
        LV.ThumbSize = 64
        ' The tests that wait for the sub item's image index rely on folder previews being on.
        LV.FolderPreview = True
        Frm.Controls.Add(LV)
        ' Showing the form and pumping once lets the control be laid out before a test loads a
        ' folder.
        Frm.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the form also disposes the docked list, and this happens before the folder is
        ' removed recursively.
        Frm.Dispose()
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>
    ''' One solid color per file lets the later pixel checks use wide channel limits despite JPEG
    ''' compression.
    ''' </summary>
    Private Shared Sub MakeJpeg(ByVal file As String, ByVal w As Integer, ByVal h As Integer, ByVal c As Color)
        Using b As New Bitmap(w, h)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(c)
            End Using
            b.Save(file, ImageFormat.Jpeg)
        End Using
    End Sub

    Private Function Item(ByVal name As String) As ListViewItem
        ' The list keys items by full path; the string indexer returns Nothing for an unknown key,
        ' which the removal tests assert.
        Return LV.Items(Path.Combine(Dir, name))
    End Function

    Private Sub Load(Optional ByVal folder As String = Nothing)
        ' The folder defaults to the test folder. The second argument False keeps the list out of
        ' the virtual mode that the VirtualMode test turns on with True. DoEvents then runs the
        ' messages the load posted.
        LV.LoadListView(If(folder, Dir), False, True)
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub ShowFolder_Synchronous_GivesThumbsSizesAndSubfolders()
        Load()
        ' Three JPEGs plus the subfolder give four items.
        Assert.Equal(4, LV.Items.Count)
        For Each lvi As ListViewItem In LV.Items
            ' An image index of 2 or less counts as no picture of its own, so every file and the
            ' previewed folder must be above it.
            Assert.True(lvi.ImageIndex > 2, lvi.Name & " has no thumbnail")
        Next
        Assert.True(CType(Item("sub").Tag, LVItemProps).isFolder)
        ' Column 5 holds the pixel size as width, a capital X, then height; column 1 holds the
        ' file size ending in KB.
        Assert.Equal("400X300", Item("a.jpg").SubItems(5).Text)
        Assert.EndsWith("KB", Item("a.jpg").SubItems(1).Text)
    End Sub

    <Fact>
    Public Sub ShowFolder_InThreads_GivesThumbs()
        ' Thumbnails now come from worker threads, so the test has to wait for them.
        LV.MultiThread = True
        Load()
        ' Polls for up to 20 seconds, pumping messages every 20 ms so that results handed back to
        ' the form's thread get applied, until no item is left at index 2 or below.
        Dim until As Date = Now.AddSeconds(20)
        While Now < until AndAlso LV.Items.Cast(Of ListViewItem).Any(Function(i) i.ImageIndex < 3)
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        For Each lvi As ListViewItem In LV.Items
            Assert.True(lvi.ImageIndex > 2, lvi.Name & " has no thumbnail")
            ' The worker disposes its source picture; the list must not hold it (the folder preview already has thumbnail size).
            Assert.Equal(64, LV.LargeImageList.Images(lvi.ImageIndex).Width)
        Next
        ' c.jpg is 60 by 80, so the worker path also fills the size column.
        Assert.Equal("60X80", Item("c.jpg").SubItems(5).Text)
    End Sub

    <Fact>
    Public Sub FolderPreviewInWorker_IsLaidOutOnThisListsThumbSize()
        ' Another list left the shared thumb size at 160; this list's worker still fills its own 64.
        LV.MultiThread = True
        LV.FileMulti = True
        ' This shared value is set after the list's own 64, so the two disagree while the worker
        ' runs.
        clsGrafics.ThumbSize = 160
        Load()
        Dim until As Date = Now.AddSeconds(20)
        ' Waits only for the subfolder item, whose preview is built from the red d.jpg.
        While Now < until AndAlso Item("sub").ImageIndex < 3
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Using b As New Bitmap(LV.LargeImageList.Images(Item("sub").ImageIndex))
            ' Point (40, 40) lies inside a 64-pixel preview; it reads red only when the red
            ' picture covers it.
            Dim c As Color = b.GetPixel(40, 40)
            Assert.True(c.R > 200 AndAlso c.G < 60, "the red picture does not fill the preview: " & c.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub SortByColumn_FolderFirstThenBySizeAndBack()
        Load()
        Dim sorted As New List(Of String)
        AddHandler LV.ColumnSorted, Sub(s, e) sorted.Add(e.Column & ":" & e.Sorting.ToString())
        ' Column 1 is the size column: the folder stays first and the pictures go b, c, a
        ' ascending.
        LV.Sort(1)
        Assert.Equal({"sub", "b.jpg", "c.jpg", "a.jpg"}, LV.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        ' A second call on the same column reverses only the pictures; the folder stays on top.
        LV.Sort(1)
        Assert.Equal({"sub", "a.jpg", "c.jpg", "b.jpg"}, LV.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        ' ColumnSorted fires once per call with the column and the new direction.
        Assert.Equal({"1:Ascending", "1:Descending"}, sorted)
    End Sub

    <Fact>
    Public Sub ManySubfoldersWithPictures_ShowTheirPreviewsInNameOrder()
        ' More than 16 items: the sort then needs the comparer to answer alike in both orders.
        Dim many As String = Path.Combine(Dir, "many")
        ' Counting down creates d20 first, so the expected order cannot come from creation order.
        ' The "00" format pads to two digits so that d02 sorts before d10 as text.
        For i As Integer = 20 To 1 Step -1
            Directory.CreateDirectory(Path.Combine(many, "d" & i.ToString("00")))
            MakeJpeg(Path.Combine(many, "d" & i.ToString("00"), "y.jpg"), 30, 30, Color.Yellow)
        Next
        LV.ShowSubFolders = True
        ' By name, ascending: the order each load applies again.
        LV.Sort(0)
        ' The second load must apply the same name order again and still give every folder a
        ' preview.
        For Each reload As Integer In {1, 2}
            Load(many)
            Assert.Equal(Enumerable.Range(1, 20).Select(Function(i) "d" & i.ToString("00")), LV.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            For Each lvi As ListViewItem In LV.Items
                Assert.True(lvi.ImageIndex > 2, lvi.Text & " has no preview")
            Next
        Next
    End Sub

    <Fact>
    Public Sub CheckedAndUnsavedItems_StayAcrossFolders()
        Load()
        ' Checking a file records its full path in ColChecked; checking the folder item records
        ' nothing.
        Item("a.jpg").Checked = True
        Item("sub").Checked = True
        Assert.True(LV.ColChecked.Contains(Path.Combine(Dir, "a.jpg")))
        Assert.False(LV.ColChecked.Contains(Path.Combine(Dir, "sub")))
        ' An item made from a bare bitmap has no file yet and is shown in cyan.
        Dim unsaved As ListViewItem = LV.InsertLVItem(New Bitmap(30, 20), False, True, True)
        Assert.Equal(Color.Cyan, unsaved.BackColor)
        Assert.True(LV.HasUnsavedImages)

        ' After moving into sub, the list holds the unsaved item, the checked a.jpg and sub's own
        ' d.jpg. Both sides are sorted, so only membership counts.
        Load(Path.Combine(Dir, "sub"))
        Assert.Equal({unsaved.Name, Path.Combine(Dir, "a.jpg"), Path.Combine(Dir, "sub", "d.jpg")}.OrderBy(Function(n) n),
                     LV.Items.Cast(Of ListViewItem).Select(Function(i) i.Name).OrderBy(Function(n) n))
        ' a.jpg, now shown outside its own folder, carries the violet background.
        Assert.Equal(Color.Violet, LV.Items(Path.Combine(Dir, "a.jpg")).BackColor)
    End Sub

    <Fact>
    Public Sub LoadChecked_RebuiltEntryDoesNotHideTheNextOne()
        ' An entry whose item lost its name is rebuilt; the flag of that rebuild must not
        ' carry over and keep the following checked item out of the list.
        Load()
        ' A new ListViewItem has an empty Name, which makes this entry for b.jpg the kind that
        ' gets rebuilt on load.
        Dim lost As New clsCol.CheckedItem With {.lvItem = New ListViewItem(), .FileName = Path.Combine(Dir, "b.jpg"),
                                                 .lvItemProps = Item("b.jpg").Tag}
        LV.ColChecked.Add(lost)
        ' c.jpg is checked after the lost entry was added, so it is the entry that follows it in
        ' ColChecked.
        Item("c.jpg").Checked = True
        Load(Path.Combine(Dir, "sub"))
        Assert.NotNull(LV.Items(Path.Combine(Dir, "b.jpg")))
        Assert.NotNull(LV.Items(Path.Combine(Dir, "c.jpg")))
    End Sub

    <Fact>
    Public Sub RenameByLabelEdit_RenamesFileAndRecordsUndo()
        Load()
        Dim oldF As String = Path.Combine(Dir, "b.jpg"), newF As String = Path.Combine(Dir, "x.jpg")
        ' The handler is called directly with b.jpg's index and the new label, as an edit in the
        ' list would call it.
        LV.ucPictureListview_AfterLabelEdit(LV, New LabelEditEventArgs(Item("b.jpg").Index, "x.jpg"))
        Assert.True(File.Exists(newF))
        Assert.False(File.Exists(oldF))
        Assert.Equal(clsUndo.EnumActionType.Rename, Undo(Undo.Count - 1).ActionType)
        ' The watcher then reports the rename.
        LV.UpdateLVItem(newF, oldF)
        ' After the update, the item is found under the new path and the old key gives Nothing.
        Assert.Equal("x.jpg", Item("x.jpg").Text)
        Assert.Null(Item("b.jpg"))
    End Sub

    <Fact>
    Public Sub RenameByLabelEdit_OntoTakenName_KeepsUndoAndRedo()
        Load()
        Dim closed As Integer = 0
        ' Each tick closes every modal form open at that moment and counts it; each failed rename
        ' is expected to show one dialog.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToArray
                                   closed += 1
                                   f.Close()
                               Next
                           End Sub
        t.Start()
        For Each name As String In {"c.jpg", "sub"}
            ' An entry put in Redo before each edit must still be there afterwards, and Undo must
            ' stay empty, since nothing was renamed.
            Dim r As clsUndo = AddToRedo(Item(name).Name, "", "Edit", clsUndo.EnumActionType.Edit, Item(name))
            ' The file and the folder are renamed onto a name that is taken, so both renames fail.
            LV.ucPictureListview_AfterLabelEdit(LV, New LabelEditEventArgs(Item(name).Index, If(name = "sub", "a.jpg", "b.jpg")))
            Assert.Contains(r, Redo)
            Assert.Empty(Undo)
        Next
        t.Stop()
        ' One dialog per failed rename gives two in all.
        Assert.Equal(2, closed)
    End Sub

    <Fact>
    Public Sub SaveEditedPicture_WritesItKeepsBackupForUndo()
        Load()
        Dim f As String = Path.Combine(Dir, "c.jpg")
        Dim lvi As ListViewItem = Item("c.jpg")
        Dim edited As New Bitmap(60, 80)
        Using g As Graphics = Graphics.FromImage(edited)
            g.Clear(Color.Red)
        End Using
        ' The red bitmap placed in Img, together with the entry in colUnsavedItems, marks c.jpg as
        ' edited but unsaved.
        CType(lvi.Tag, LVItemProps).Img = edited
        LV.colUnsavedItems.Add(New clsCol.CheckedItem(lvi, Nothing, Nothing))

        ' SaveLVItem returns the path it wrote, which here is the item's own file.
        Assert.Equal(f, LV.SaveLVItem(lvi, False, True))

        Dim u As clsUndo = Undo(Undo.Count - 1)
        Assert.Equal(f, u.OrigPath)
        ' The backup sits next to the file, with ".~BAK0" appended to its name.
        Assert.Equal(f & ".~BAK0", u.BakPath)
        Using saved As New Bitmap(f), bak As New Bitmap(u.BakPath)
            Dim s As Color = saved.GetPixel(30, 40), b As Color = bak.GetPixel(30, 40)
            Assert.True(s.R > 150 AndAlso s.G < 50, "saved picture is not the red edit")
            ' Yellow shows as high red and green with low blue, so the backup must still be the
            ' picture from before the edit.
            Assert.True(b.R > 200 AndAlso b.G > 200 AndAlso b.B < 80, "backup is not the yellow original")
        End Using
        Assert.False(LV.HasUnsavedImages)
        ' After saving, no unsaved pictures remain and the item no longer holds its edited image.
        Assert.Null(CType(lvi.Tag, LVItemProps).Img)
    End Sub

    Private Sub ChooseFromMenu(ByVal index As Integer)
        ' The timer must be running before Drop is called, because the drop waits for a menu
        ' choice. It stops on its first tick so the entry is clicked only once. In these tests,
        ' index 1 leads to a move and index 0 to a copy.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               LV.CopyMoveMenu.Items(index).PerformClick()
                           End Sub
        t.Start()
    End Sub

    <Fact>
    Public Sub DragIn_FilesGoThroughCopyMoveMenu()
        Load()
        Dim args As CopyOrMoveFilesEventArgs = Nothing
        ' The handler copies nothing; it keeps the arguments and reports success.
        AddHandler LV.CopyOrMoveFiles, Sub(s As Object, ByRef e As CopyOrMoveFilesEventArgs)
                                           args = e
                                           e.CopySuccessful = True
                                       End Sub
        ' The dropped path need not exist, because the handler never touches it.
        Dim data As New DataObject(DataFormats.FileDrop, New String() {"/tmp/elsewhere.jpg"})
        ' The source allows both copy and move, which leaves the choice to the menu.
        Dim drop As New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None)
        ChooseFromMenu(1)
        LV.Drop(drop)
        Assert.Equal(DragDropEffects.Move, drop.Effect)
        Assert.Equal(ClsGlobal.enumCopyMove.move, args.CopyOrMove)
    End Sub

    <Fact>
    Public Sub DragIn_BitmapBecomesUnsavedPicture()
        Load()
        Dim data As New DataObject(DataFormats.Bitmap, New Bitmap(20, 10))
        Dim drop As New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None)
        ChooseFromMenu(0)
        LV.Drop(drop)
        Assert.Equal(DragDropEffects.Copy, drop.Effect)
        ' The dropped bitmap becomes an unsaved item named NewDragedImage000.jpg in the loaded
        ' folder.
        Assert.True(LV.colUnsavedItems.Contains(Path.Combine(Dir, "NewDragedImage000.jpg")))
    End Sub

    <Fact>
    Public Sub DiskChanges_AddUpdateAndRemoveItems()
        Load()
        Dim f As String = Path.Combine(Dir, "e.jpg")
        MakeJpeg(f, 10, 10, Color.Black)
        ' A new file on disk is added to the list when it is reported.
        LV.UpdateLVItem(f)
        Assert.NotNull(Item("e.jpg"))
        ' A changed file is updated in place and stays in the list.
        MakeJpeg(Path.Combine(Dir, "a.jpg"), 500, 300, Color.Blue)
        ' The same ListViewItem object comes back, so the change updates the item in place.
        Assert.Same(Item("a.jpg"), LV.UpdateLVItem(Path.Combine(Dir, "a.jpg")))
        Assert.NotNull(Item("a.jpg"))
        File.Delete(f)
        ' Reporting a path whose file is gone removes its item.
        LV.UpdateLVItem(f)
        Assert.Null(Item("e.jpg"))
    End Sub

    <Fact>
    Public Sub VirtualMode_InsertedPictureAndRenamedFolderShowOnce()
        ' True as the second argument puts the list in virtual mode, where VirtualListSize counts
        ' the four entries.
        LV.LoadListView(Dir, True, True)
        Application.DoEvents()
        Assert.Equal(4, LV.VirtualListSize)
        LV.InsertLVItem(New Bitmap(30, 20), False, True, True)
        ' The inserted picture raises the size to 5.
        Assert.Equal(5, LV.VirtualListSize)
        Directory.Move(Path.Combine(Dir, "sub"), Path.Combine(Dir, "sub2"))
        ' The folder is renamed on disk first, then reported with its new and old paths.
        LV.UpdateLVItem(Path.Combine(Dir, "sub2"), Path.Combine(Dir, "sub"), True, False)
        ' The cache still holds five entries, with sub2 only once, so the rename replaced the
        ' entry instead of adding one.
        Assert.Equal(5, LV.myCache.Count)
        Assert.Equal(1, LV.myCache.Cast(Of ListViewItem).Count(Function(i) i.Text = "sub2"))
    End Sub

    <Fact>
    Public Sub InsertFromWorkerThread_KeepsTheGivenName()
        Load()
        Dim f As String = Path.Combine(Dir, "scan.jpg")
        ' The insert runs on a thread-pool task; the last argument is the name the item must keep.
        Dim t = Threading.Tasks.Task.Run(Function() LV.InsertLVItem(New Bitmap(30, 20), False, True, False, Nothing, Nothing, f))
        ' The form's messages keep being pumped while the task is pending, instead of blocking on
        ' it.
        While Not t.IsCompleted
            Application.DoEvents()
        End While
        Assert.Equal(f, t.Result.Name)
    End Sub

    <Fact>
    Public Sub DeleteLVItem_MovesSelectionOffTheDeletedItem()
        Load()
        ' b.jpg is made the selected picture before its file and item are removed.
        LV.SelImagePath = Path.Combine(Dir, "b.jpg")
        File.Delete(Path.Combine(Dir, "b.jpg"))
        LV.DeleteLVItem(Path.Combine(Dir, "b.jpg"))
        Assert.Null(Item("b.jpg"))
        ' After the delete, the selection points somewhere else.
        Assert.NotEqual(Path.Combine(Dir, "b.jpg"), LV.SelImagePath)
    End Sub
End Class
