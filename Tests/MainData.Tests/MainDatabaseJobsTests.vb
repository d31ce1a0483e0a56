''' <summary>
''' The catalogue jobs of the running main window: its category tree and list, the search (frmQuery),
''' the import of another catalogue and the favourites menu.
''' </summary>
Partial Public Class MainDataTests

    ''' <summary>
    ''' The main window's category tree, looked up again on each access and cast to the data
    ''' treeview type, so tests can call its menu handlers and read its nodes directly.
    ''' </summary>
    Private Shared ReadOnly Property Tree As clsPPData.clsPPDataTreeview
        Get
            Return CType(Mb(Main(), "clsTVData"), clsPPData.clsPPDataTreeview)
        End Get
    End Property

    ''' <summary>
    ''' Picks the first method of that name whose parameter count equals the number of arguments, so
    ''' overloads with the same count are not told apart by type. If nothing matches, First throws
    ''' and that exception is not caught. A handler's own exception reaches the test unwrapped from
    ''' the TargetInvocationException. For example, Invoke(Tree, "CMnuAddCat_Click", Tree,
    ''' EventArgs.Empty) runs the two-parameter handler of that name.
    ''' </summary>
    Private Shared Function Invoke(ByVal o As Object, ByVal name As String, ParamArray args() As Object) As Object
        Try
            Return o.GetType.GetMethods(Flags).First(Function(m) m.Name = name AndAlso m.GetParameters.Length = args.Length).Invoke(o, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Answers the next text prompt (InputBox) with text.</summary>
    Private Shared Sub AnswerText(ByVal text As String)
        ' The answer returns False when the form has no text box. Otherwise it fills the first
        ' text box and clicks the form's AcceptButton, so the prompt needs an accept button set.
        _answer = Function(f)
                      Dim box As TextBox = f.Controls.OfType(Of TextBox).FirstOrDefault
                      If box Is Nothing Then Return False
                      box.Text = text
                      f.AcceptButton.PerformClick()
                      Return True
                  End Function
    End Sub

    ''' <summary>A category under the root, added through the tree's menu as a user names it.</summary>
    Private Shared Function AddCategory(ByVal name As String) As TreeNode
        ' The root is selected and the answer registered before the add handler runs, so the name
        ' prompt it opens is answered with the given name. The new node is then found by its text
        ' under the root; Single fails if the name is missing or appears twice.
        Tree.SelectedNode = Tree.Nodes(0)
        AnswerText(name)
        Invoke(Tree, "CMnuAddCat_Click", Tree, EventArgs.Empty)
        Return Tree.Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = name)
    End Function

    ''' <summary>Drops the shown folder's pictures on a category node and picks "copy" in the tree's copy/move menu.</summary>
    Private Shared Sub DropPictures(ByVal node As TreeNode)
        ' Loads the picture folder first, so a.jpg and b.jpg are in the list when their paths are
        ' dropped.
        Run("LoadListView", Pics)
        Pump(800)
        Dim files As String() = {Path.Combine(Pics, "a.jpg"), Path.Combine(Pics, "b.jpg")}
        ' The copy choice is clicked from a timer rather than after the drop call, since the drop
        ' handler opens the copy/move menu. The timer checks every 200 ms and stops itself on the
        ' first tick that finds the menu visible, so copy is clicked once.
        Dim menu As New Timer With {.Interval = 200}
        AddHandler menu.Tick, Sub()
                                  If Not CType(Mb(Tree, "cmnuCopyMove"), ContextMenuStrip).Visible Then Exit Sub
                                  menu.Stop()
                                  CType(Mb(Tree, "cmnuCopy"), ToolStripItem).PerformClick()
                              End Sub
        menu.Start()
        node.EnsureVisible()
        ' EnsureVisible runs first so the node's bounds lie inside the tree. The point 5 pixels
        ' inside the node is turned into screen coordinates, which is what DragEventArgs carries.
        Dim p As Point = Tree.PointToScreen(New Point(node.Bounds.X + 5, node.Bounds.Y + 5))
        ' The data is a file drop of the two paths, with no keys held, both copy and move allowed,
        ' and no effect chosen yet.
        Invoke(Tree, "clsTVDragDrop", Tree, New DragEventArgs(New DataObject(DataFormats.FileDrop, files), 0, p.X, p.Y, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None))
        ' Disposal ends the polling even if the menu never showed.
        menu.Dispose()
    End Sub

    ''' <summary>The list's pictures from the catalogue (unsaved and checked items of other jobs stay in front of any view).</summary>
    Private Shared Function Shown() As clsPPData.clsPictureDataListview.DataLVItem()
        ' Filtering by type skips list items that are not DataLVItem. The array is a snapshot
        ' taken at the time of the call.
        Return CType(LV.Items, ListView.ListViewItemCollection).OfType(Of clsPPData.clsPictureDataListview.DataLVItem).ToArray
    End Function

    Private Shared Function Count(ByVal sql As String) As Integer
        ' The caller builds the whole SQL text, and the query runs against the main window's open
        ' catalogue.
        Return Main().DBPP.ExecuteScalarInt(sql)
    End Function

    <Fact>
    Public Sub Categories_AddDropShowAndDelete_FromTheWindowsTreeAndList()
        Dim frm = Main()
        Dim node As TreeNode = AddCategory("Holidays")
        Dim id As Long = CType(node.Tag, clsPPData.clsPPDataTreeview.DataNodeProps).CategoryRow.ID
        DropPictures(node)
        ' One link row for each of the two dropped files, a.jpg and b.jpg, under the new
        ' category's ID.
        Assert.Equal(2, Count("SELECT COUNT(*) FROM CategoriesOfPictures WHERE CategoryID = " & id))
        Tree.SelectedNode = node
        Pump(500)
        Assert.Contains("Holidays", frm.Text)
        ' The names are sorted so the list's own order does not matter.
        Assert.Equal({"a.jpg", "b.jpg"}, Shown.Select(Function(i) Path.GetFileName(i.Name)).OrderBy(Function(s) s).ToArray)
        ' Deletion acts on the selected node, which is "Holidays" since the selection above.
        Invoke(Tree, "cMnuDelete_Click", Tree, EventArgs.Empty)
        Assert.DoesNotContain(Tree.Nodes(0).Nodes.Cast(Of TreeNode), Function(n) n.Text = "Holidays")
        Assert.Equal(0, Count("SELECT COUNT(*) FROM ParentCategories WHERE CategoryID = " & id))
        ' Reloads the folder so the list no longer shows the deleted category.
        Run("LoadListView", Pics)
    End Sub

    <Fact>
    Public Sub Database_Search_ShowsTheMatchingPicturesAndTheRootStaysSelectable()
        Dim frm = Main()
        Dim node As TreeNode = AddCategory("Searched")
        DropPictures(node)
        ' Fills frmQuery's name field with "b.jp" and returns False for every form, unlike
        ' AnswerText, which returns True once it has answered.
        _answer = Function(f)
                      If f.GetType.Name <> "frmQuery" Then Return False
                      CType(Mb(f, "txtName"), TextBox).Text = "b.jp"
                      Return False
                  End Function
        Click("mnuSearchDatabase_Click")
        Pump(500)
        ' The search must not change the tree: only "Searched" stays under the root.
        Assert.Equal({"Searched"}, Tree.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
        ' Only b.jpg contains "b.jp"; a.jpg does not match.
        Assert.Equal({Path.Combine(Pics, "b.jpg")}, Shown.Select(Function(i) i.Name).ToArray)
        ' The root's own link row is not among the results; selecting the root must not fail.
        Tree.SelectedNode = Tree.Nodes(0)
        ' The refresh runs with the root selected, the case the comment above guards.
        Tree.cmnuRefresh_Click(Tree, EventArgs.Empty)
        Tree.SelectedNode = Tree.Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "Searched")
        Invoke(Tree, "cMnuDelete_Click", Tree, EventArgs.Empty)
        Run("LoadListView", Pics)
    End Sub

    <Fact>
    Public Sub Database_Import_BringsTheOtherCataloguesCategoryAndPicture()
        Dim frm = Main()
        ' The other catalogue is copied from the empty template next to the application's
        ' assembly, overwriting any copy left from an earlier run.
        Dim other As String = Path.Combine(Root, "other.sqlite")
        Dim pic As String = Path.Combine(Root, "trip", "c.jpg")
        Picture(pic, Color.Orange)
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(BrabeTro.frmMain).Assembly.Location), "Database", "PPSqliteEmpty.sqlite"), other, True)
        Using db As New clsPPData.dsPP(other, Nothing, Nothing)
            ' One category, "Trip" with ID 1, and its parent link, plus picture 0, whose comment
            ' is "sunny", linked to that category.
            db.ExecuteCommand("INSERT INTO Categories VALUES (1, 'Trip'); INSERT INTO ParentCategories VALUES (1, 1, 0, '', 0); " &
                              "INSERT INTO Pictures VALUES (0, '" & pic & "', 'sunny', '', 'c.jpg', '2026-01-02 03:04:05', '2026-01-02 03:04:05', 80, 60, 100, 0); " &
                              "INSERT INTO CategoriesOfPictures VALUES (0, 0, 1, 0)")
        End Using
        ' As after the start, no category is selected: the tree is still refreshed.
        Tree.SelectedNode = Nothing
        AnswerFile(other)
        Click("mnuImportDatabase_Click")
        Assert.Empty(Seen)
        ' The join requires the category name and the picture's comment to arrive together in one
        ' link row.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM CategoriesOfPictures o JOIN Categories c ON c.ID = o.CategoryID JOIN Pictures p ON p.ID = o.PictureID WHERE c.Name = 'Trip' AND p.Comment = 'sunny'"))
        ' Exactly one ROOT category: the import adds none of its own.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Categories WHERE Name = 'ROOT'"))
        ' No picture keeps ID 0, so the imported picture was stored under a new ID.
        Assert.Equal(0, Count("SELECT COUNT(*) FROM Pictures WHERE ID = 0"))
        ' The other catalogue has no thumbnails: the list makes them from the files.
        Tree.SelectedNode = Tree.Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "Trip")
        Pump(800)
        ' An ImageIndex of 0 or more means a thumbnail image was assigned to the item.
        Assert.True(Shown.Single.ImageIndex >= 0, "no thumbnail")
        ' The comment search finds it; a search that finds nothing empties the list and the title.
        Dim query As Form = Nothing
        ' Each search captures the frmQuery form in query and fills its comment field, then
        ' returns the full paths of the listed pictures.
        Dim search = Function(comment As String)
                         _answer = Function(f)
                                       If f.GetType.Name = "frmQuery" Then query = f : CType(Mb(f, "txtComment"), TextBox).Text = comment
                                       Return False
                                   End Function
                         Click("mnuSearchDatabase_Click")
                         Pump(500)
                         Return Shown.Select(Function(i) i.Name).ToArray
                     End Function
        Assert.Equal({pic}, search("sunny"))
        Assert.Empty(search("purple"))
        ' Cleared on the captured form so the "purple" filter set here is not left in it.
        CType(Mb(query, "txtComment"), TextBox).Text = ""
        Assert.DoesNotContain("Trip", frm.Text)
        ' Refreshing the tree brings the list back out of the empty search result.
        Tree.cmnuRefresh_Click(Tree, EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub Favourites_AddFolderAndOpenItsFavourite_FromTheMenu()
        Dim frm = Main()
        ' The favourite is opened from an empty folder.
        Dim elsewhere As String = Directory.CreateDirectory(Path.Combine(Root, "empty")).FullName
        Run("LoadListView", Pics)
        Pump(800)
        ' The name prompt of the new favourites folder is answered with "Colours".
        AnswerText("Colours")
        Run("mnuAddFavFolder_Click", frm.mnuFavAddFolder, EventArgs.Empty)
        ' The new folder is the last menu item of the favourites menu.
        Dim folder As ToolStripMenuItem = frm.mnuFavorites.DropDownItems.OfType(Of ToolStripMenuItem).Last
        Assert.Equal("Colours", folder.Text)
        Dim b As String = Path.Combine(Pics, "b.jpg")
        LV.SelImagePath = b
        ' The folder's own add item, named with the prefix "fldrAddFAv", adds the picture set as
        ' SelImagePath just before, which shows up as "b.jpg".
        folder.DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Name.StartsWith("fldrAddFAv")).PerformClick()
        Dim fav As ToolStripItem = folder.DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Text = "b.jpg")
        Run("LoadListView", elsewhere)
        Pump(800)
        ' The viewer borrows the menu's items; opening the main menu takes them back.
        Dim viewer As Object = Mb(frm, "_frmViewer")
        ' The viewer's opening handler runs first and leaves the main menu empty; the main menu's
        ' own opening handler then gets the folder back.
        Invoke(viewer, "mnuFavorites_DropDownOpening", viewer, EventArgs.Empty)
        Assert.Empty(frm.mnuFavorites.DropDownItems)
        Run("mnuFavorites_DropDownOpening", frm.mnuFavorites, EventArgs.Empty)
        Assert.Contains(folder, frm.mnuFavorites.DropDownItems.Cast(Of ToolStripItem))
        fav.PerformClick()
        Pump(800)
        ' Opening the favourite loads the folder that holds b.jpg.
        Assert.Equal(Pics, CStr(LV.path))
    End Sub

    <Fact>
    Public Sub Favourites_OldFavouriteSettings_AreMovedIntoANewFolderOfTheMenu()
        Dim frm = Main()
        ' Opening the menu first fills it, so n counts the items already there.
        Run("mnuFavorites_DropDownOpening", frm.mnuFavorites, EventArgs.Empty)
        Dim n As Integer = frm.mnuFavorites.DropDownItems.Count
        ' An old-style setting holding a single picture path under "Fav1".
        SaveSetting("PhotoPrinter", "Favorites", "Fav1", Path.Combine(Pics, "a.jpg"))
        Run("InitFav", New Object() {Nothing})
        ' One new menu item, the folder the old favourite is moved into.
        Assert.Equal(n + 1, frm.mnuFavorites.DropDownItems.Count)
        Dim old As ToolStripMenuItem = frm.mnuFavorites.DropDownItems.OfType(Of ToolStripMenuItem).Last
        Assert.Contains(old.DropDownItems.Cast(Of ToolStripItem), Function(i) i.Text = "a.jpg")
        ' The old settings section is gone once it has been moved.
        Assert.Null(EnumSetting("PhotoPrinter", "Favorites"))
    End Sub

    <Fact>
    Public Sub Favourites_DeleteAFavouriteGoneFromTheReloadedTable_TellsTheUser()
        Dim frm = Main()
        Run("mnuFavorites_DropDownOpening", frm.mnuFavorites, EventArgs.Empty)
        Run("LoadListView", Pics)
        Pump(800)
        LV.SelImagePath = Path.Combine(Pics, "a.jpg")
        Run("mnuAddFav_Click", frm.mnuAddFav, EventArgs.Empty)
        Dim fav As ToolStripMenuItem = frm.mnuFavorites.DropDownItems.OfType(Of ToolStripMenuItem).Last
        Dim del As ToolStripItem = fav.DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Name.StartsWith("FavDelete"))
        ' A reload of the favourites table no longer holds the row: the cached row is detached and its ID is not found.
        Dim row As clsPPData.dsPP.FavoritesRow = CType(Mb(fav.Tag, "FavRow"), clsPPData.dsPP.FavoritesRow)
        ' Removing the row from the loaded table leaves the menu item's cached row detached, as a
        ' reloaded table would.
        frm.DBPP.Favorites.Rows.Remove(row)
        Seen.Clear()
        Run("FavDelete_Click", del, EventArgs.Empty)
        ' One entry in Seen, and the favourite's menu item stays in the menu.
        Assert.Single(Seen)
        Assert.Contains(fav, frm.mnuFavorites.DropDownItems.Cast(Of ToolStripItem))
    End Sub

    <Fact>
    Public Sub Database_CopyToDocumentsWhereItAlreadyLies_OverwriteKeepsTheCatalogue()
        Dim frm = Main()
        Dim docs As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "BrabeTro")
        ' A GUID in "N" format (32 hex digits) keeps the file name from clashing with any real
        ' catalogue in Documents.
        Dim name As String = "test" & Guid.NewGuid.ToString("N") & ".sqlite"
        Dim db As String = Path.Combine(docs, name)
        Directory.CreateDirectory(docs)
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(BrabeTro.frmMain).Assembly.Location), "Database", "PPSqliteEmpty.sqlite"), db)
        Dim size As Long = New FileInfo(db).Length
        ' Both settings are read first so the Finally block can put them back whatever CheckDBPath
        ' changes.
        Dim dbPath As String = GetSetting("PhotoPrinter", "Settings", "DBPath", "", "")
        Dim copied As String = GetSetting("PhotoPrinter", "Settings", "DatabaseCopied", "", "")
        Try
            ' After an error with the catalogue, the copy to Documents is offered; the user overwrites the copy there.
            Seen.Clear()
            ' CheckDBPath returns the path of the copy in Documents; Seen gets one entry.
            Assert.Equal(db, CStr(Run("CheckDBPath", docs, name, True)))
            Assert.Single(Seen)
            Assert.True(File.Exists(db))
            ' The file keeps its size, since the copy overwrote it with the same catalogue.
            Assert.Equal(size, New FileInfo(db).Length)
        Finally
            SaveSetting("PhotoPrinter", "Settings", "DBPath", dbPath)
            SaveSetting("PhotoPrinter", "Settings", "DatabaseCopied", copied)
            File.Delete(db)
        End Try
    End Sub

    <Fact>
    Public Sub Database_NewThenImport_WithACategorySelected_ShowsTheImportedCategory()
        Dim frm = Main()
        ' The working catalogue is saved so it can be reopened at the end.
        Dim before As String = CStr(Mb(frm, "WorkingDB"))
        Dim other As String = Path.Combine(Root, "other2.sqlite")
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(BrabeTro.frmMain).Assembly.Location), "Database", "PPSqliteEmpty.sqlite"), other, True)
        Using db As New clsPPData.dsPP(other, Nothing, Nothing)
            ' Category "Album" with two pictures, a.jpg and b.jpg, each linked to it.
            db.ExecuteCommand("INSERT INTO Categories VALUES (1, 'Album'); INSERT INTO ParentCategories VALUES (1, 1, 0, '', 0); " &
                              "INSERT INTO Pictures VALUES (0, '" & Path.Combine(Pics, "a.jpg") & "', '', '', 'a.jpg', '2026-01-02 03:04:05', '2026-01-02 03:04:05', 80, 60, 100, 0); " &
                              "INSERT INTO Pictures VALUES (1, '" & Path.Combine(Pics, "b.jpg") & "', '', '', 'b.jpg', '2026-01-02 03:04:05', '2026-01-02 03:04:05', 80, 60, 100, 0); " &
                              "INSERT INTO CategoriesOfPictures VALUES (0, 0, 1, 0); INSERT INTO CategoriesOfPictures VALUES (1, 1, 1, 0)")
        End Using
        ' A category is selected in the old catalogue before the new one is made, the case this
        ' test covers.
        Tree.SelectedNode = AddCategory("Selected")
        AnswerFile(Path.Combine(Root, "new2.sqlite"))
        Click("mnuNewDB_Click")
        AnswerFile(other)
        Click("mnuImportDatabase_Click")
        Assert.Empty(Seen)
        ' Only "Album": "Selected" belonged to the catalogue that was replaced.
        Assert.Equal({"Album"}, Tree.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
        ' Reopens the catalogue the test started with.
        AnswerFile(before)
        Click("mnuOpenDatabase_Click")
    End Sub
End Class
