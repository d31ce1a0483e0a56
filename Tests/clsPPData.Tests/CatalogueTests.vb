''' <summary>
''' Integration tests for the picture catalogue. Each opens a fresh Catalogue fixture, a temporary
''' copy of the empty SQLite file loaded into dsPP with a tree and list view on a shown form. Tests
''' drive the tree, list and data set through public methods, or through private menu and event
''' handlers via reflection. They check the outcome with SQL on a separate connection.
''' Catalogue.Answer must be armed before any call that opens a modal dialog, because that call
''' blocks until the dialog closes. MakeTrip gives a Trip folder with a.jpg and b.jpg and a Beach
''' sub-folder with c.jpg, hence three pictures in all and two in Trip itself.
''' </summary>
Public Class CatalogueTests

    <Fact>
    Public Sub OpenCatalogue_LoadDataCreatesTheRootRows()
        Using c As New Catalogue
            ' Loading an empty catalogue is expected to create the root node "//", the root
            ' parent-category row 0, a picture row -1 named root and a favourites folder -1 that
            ' is its own parent.
            Assert.Equal("//", c.Tree.Nodes(0).Text)
            Assert.Equal(0L, c.RootPCat.ID)
            Assert.Equal("root", CStr(c.Scalar("SELECT File FROM Pictures WHERE ID = -1")))
            Assert.Equal(-1L, CLng(c.Scalar("SELECT ParentID FROM FavFolder WHERE ID = -1")))
        End Using
    End Sub

    <Fact>
    Public Sub OpenCatalogue_MissingFileThrows()
        Dim missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sqlite")
        ' A missing file makes the constructor throw rather than create an empty database.
        Assert.Throws(Of ApplicationException)(Function() New dsPP(missing, Nothing, Nothing))
        Assert.False(File.Exists(missing))
    End Sub

    <Fact>
    Public Sub AddCategory_SubCategoryAndLink()
        Using c As New Catalogue
            ' The root category is reached through its self-link row.
            Dim root = c.RootPCat.CategoriesRowByParentCatCat_Cat
            ' As CMnuAddCat_Click does with the typed name.
            Dim holidays = c.DB.AddCategory("Holidays", False, "", False, False, root, Nothing, Nothing)
            ' AddCategory on the data set only adds rows; the tree gets a node only through this
            ' call, which the node check below relies on. Beach never gets one.
            c.Tree.AddCategory(holidays, False, False)
            Dim beach = c.DB.AddCategory("Beach", False, "", False, False, holidays, Nothing, Nothing)
            ' A link: Beach also directly under the root.
            Dim link = c.DB.AddCategory(beach, root, "", False, False, Nothing)
            Assert.Equal(0L, link.ParentCategoryID)
            ' Beach now has two parents, Holidays and the root.
            Assert.Equal(2, c.DB.NumParents(beach, Nothing))
            ' The original parent row still points to Holidays; only the new link points to 0.
            Assert.Equal(holidays.ID, CLng(c.Scalar("SELECT ParentCategoryID FROM ParentCategories WHERE CategoryID = " & beach.ID & " AND ParentCategoryID <> 0")))
            Assert.Contains(c.Tree.Nodes(0).Nodes.Cast(Of TreeNode), Function(n) n.Text = "Holidays")
            Assert.Throws(Of dsPP.CategoryMayNotBeAddedToItselfException)(Sub() c.DB.AddCategory(holidays, holidays, "", False, False, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub InsertFolder_CategoriesPicturesThumbsAndComment()
        Using c As New Catalogue
            Dim trip = c.MakeTrip()
            ' The comment and description go to every inserted picture, including c.jpg in the
            ' Beach sub-folder.
            c.InsertFolder(trip, c.RootPCat, "sunny day", "Dad on the pier")
            ' The category keeps the disk folder it came from.
            Assert.Equal(trip, CStr(c.Scalar("SELECT Folder FROM ParentCategories WHERE CategoryID = (SELECT ID FROM Categories WHERE Name = 'Trip')")))
            ' The sub-folder becomes a sub-category of Trip.
            Assert.Equal(1L, CLng(c.Scalar("SELECT COUNT(*) FROM ParentCategories p JOIN Categories k ON k.ID = p.CategoryID JOIN Categories t ON t.ID = p.ParentCategoryID WHERE k.Name = 'Beach' AND t.Name = 'Trip'")))
            ' Three pictures, each linked to one category and each given a thumbnail.
            Assert.Equal(3L, CLng(c.Scalar("SELECT COUNT(*) FROM CategoriesOfPictures")))
            Assert.Equal(3L, CLng(c.Scalar("SELECT COUNT(DISTINCT PictureID) FROM Thumbs")))
            Assert.Equal("sunny day", CStr(c.Scalar("SELECT Comment FROM Pictures WHERE Name = 'a.jpg'")))
            Assert.Equal("Dad on the pier", CStr(c.Scalar("SELECT Description FROM Pictures WHERE Name = 'c.jpg'")))
        End Using
    End Sub

    <Fact>
    Public Sub LoadCategory_ShowsThePicturesWithThumbnailsFromTheDatabase()
        Using c As New Catalogue
            c.InsertFolder(c.MakeTrip(), c.RootPCat)
            ' Only Trip's own two pictures are listed; c.jpg belongs to Beach.
            c.List.LoadCategory(c.PCat("Trip"), False, 0)
            Assert.Equal(2, c.List.Items.Count)
            Dim item = CType(c.List.Items(0), clsPictureDataListview.DataLVItem)
            Assert.NotNull(item.PictureRow)
            ' A non-negative image index means a thumbnail from the database was put in the list's
            ' image list.
            Assert.True(item.ImageIndex >= 0, "no thumbnail")
        End Using
    End Sub

    <Fact>
    Public Sub RenameAndDeleteCategory()
        Using c As New Catalogue
            Dim cat = c.DB.AddCategory("Holidays", False, "", False, False, c.RootPCat.CategoriesRowByParentCatCat_Cat, Nothing, Nothing)
            c.Tree.AddCategory(cat, False, False)
            Dim node = c.Tree.Nodes(0).Nodes(0)
            Dim id = cat.ID
            ' The label-edit handler is private, so it is called by reflection with the new text
            ' as a user edit would give it.
            Catalogue.Invoke(c.Tree, "clsPPDataTreeview_AfterLabelEdit", c.Tree, New NodeLabelEditEventArgs(node, "Journeys"))
            Assert.Equal("Journeys", CStr(c.Scalar("SELECT Name FROM Categories WHERE ID = " & id)))
            ' Delete acts on the selected node.
            c.Tree.SelectedNode = node
            ' Armed before the blocking delete, so the confirmation is answered Yes.
            Catalogue.Answer("MessageBoxForm", DialogResult.Yes)
            Catalogue.Invoke(c.Tree, "cMnuDelete_Click", c.Tree, EventArgs.Empty)
            ' Every parent row of the category is gone, and with it the node.
            Assert.Equal(0L, CLng(c.Scalar("SELECT COUNT(*) FROM ParentCategories WHERE CategoryID = " & id)))
            Assert.Empty(c.Tree.Nodes(0).Nodes)
        End Using
    End Sub

    <Fact>
    Public Sub ChangeFolderInDatabase_LeavesASiblingFolderAlone()
        Using c As New Catalogue
            Dim trip = c.MakeTrip()
            ' Trip2 shares Trip's path as a prefix, so a plain prefix replace would also move it.
            Directory.CreateDirectory(trip & "2")
            Catalogue.MakePicture(Path.Combine(trip & "2", "d.jpg"))
            c.InsertFolder(trip, c.RootPCat)
            c.InsertFolder(trip & "2", c.RootPCat)
            c.DB.ChangeFolderInDatabase(trip, trip & "X")
            ' Pictures of Trip now point into TripX.
            Assert.Equal(Path.Combine(trip & "X", "a.jpg"), CStr(c.Scalar("SELECT File FROM Pictures WHERE Name = 'a.jpg'")))
            ' The sibling folder keeps its picture paths and its category folder.
            Assert.Equal(Path.Combine(trip & "2", "d.jpg"), CStr(c.Scalar("SELECT File FROM Pictures WHERE Name = 'd.jpg'")))
            Assert.Equal(trip & "2", CStr(c.Scalar("SELECT Folder FROM ParentCategories WHERE CategoryID = (SELECT ID FROM Categories WHERE Name = 'Trip2')")))
        End Using
    End Sub

    <Fact>
    Public Sub CopyCategory_AsPasteDoes()
        Using c As New Catalogue
            c.InsertFolder(c.MakeTrip(), c.RootPCat)
            Dim target = c.DB.AddCategory("Best", False, "", False, False, c.RootPCat.CategoriesRowByParentCatCat_Cat, Nothing, Nothing)
            Dim bestPCat = target.GetParentCategoriesRowsByParentCatCat_Cat()(0)
            ' PasteTreeNode copies the copied node's category under the selected one.
            Catalogue.Invoke(c.Tree, "InsertAndCopyPCat", bestPCat, c.PCat("Trip"), True, False, False, Nothing, False)
            Dim tripCopy = CLng(c.Scalar("SELECT CategoryID FROM ParentCategories WHERE ParentCategoryID = " & target.ID))
            ' The child of Best is a new category, not a link to Trip.
            Assert.NotEqual(c.PCat("Trip").CategoryID, tripCopy)
            ' Trip's two pictures are linked to the copy.
            Assert.Equal(2L, CLng(c.Scalar("SELECT COUNT(*) FROM CategoriesOfPictures WHERE CategoryID = " & tripCopy)))
            ' The Beach sub-category is copied too, so the name exists twice.
            Assert.Equal(2L, CLng(c.Scalar("SELECT COUNT(*) FROM Categories WHERE Name = 'Beach'")))
        End Using
    End Sub

    <Fact>
    Public Sub DragCategoryOntoItself_ReportsNoMove()
        Using c As New Catalogue
            c.InsertFolder(c.MakeTrip(), c.RootPCat)
            Dim trip = c.Tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "Trip")
            trip.EnsureVisible()
            ' DragEventArgs carries screen coordinates, so the point on the node is converted.
            Dim pt = c.Tree.PointToScreen(New Point(trip.Bounds.X + 2, trip.Bounds.Y + 2))
            ' The drag-over showed a move; the user picks "Move" and confirms the message.
            Dim e As New DragEventArgs(New DataObject(trip), 0, pt.X, pt.Y, DragDropEffects.All, DragDropEffects.Move)
            ' The drop blocks waiting for the user's choice; this timer picks Move and Answer then
            ' confirms the message, so both start before the drop.
            Dim tm As New Timer With {.Interval = 100}
            AddHandler tm.Tick, Sub()
                                    tm.Stop()
                                    Catalogue.Invoke(c.Tree, "cmnuMove_Click", c.Tree, EventArgs.Empty)
                                End Sub
            tm.Start()
            Catalogue.Answer("MessageBoxForm", DialogResult.OK)
            Catalogue.Invoke(c.Tree, "clsTVDragDrop", c.Tree, e)
            ' The drag source deletes the category when the drop reports Move.
            Assert.Equal(DragDropEffects.None, e.Effect)
        End Using
    End Sub

    <Fact>
    Public Sub RenameAndDeletePicture()
        Using c As New Catalogue
            c.InsertFolder(c.MakeTrip(), c.RootPCat)
            c.List.LoadCategory(c.PCat("Trip"), False, 0)
            Dim item = CType(c.List.Items(0), clsPictureDataListview.DataLVItem)
            Dim id = item.PictureRow.ID
            ' Renames the first item; this handler is public, so no reflection is needed.
            c.List.ucPictureListview_AfterLabelEdit(c.List, New LabelEditEventArgs(0, "Pier"))
            Assert.Equal("Pier", CStr(c.Scalar("SELECT Name FROM Pictures WHERE ID = " & id)))
            ' Delete acts on the selected items.
            item.Selected = True
            Catalogue.Answer("MessageBoxForm", DialogResult.Yes)
            Catalogue.Invoke(c.List, "cMnuDelete_Click", c.List, EventArgs.Empty)
            ' The picture's category links are removed and one of two items is left.
            Assert.Equal(0L, CLng(c.Scalar("SELECT COUNT(*) FROM CategoriesOfPictures WHERE PictureID = " & id)))
            Assert.Equal(1, c.List.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SlideShowNumbering_NamesThePicturesByPosition()
        Using c As New Catalogue
            c.InsertFolder(c.MakeTrip(), c.RootPCat)
            Dim pcat = c.PCat("Trip")
            c.Tree.SelectedNode = c.Tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "Trip")
            ' The slide-show command sets bit 256 of the category's Options and numbers its
            ' pictures 1 and 2.
            Catalogue.Invoke(c.Tree, "cmnuSlideShow_Click", c.Tree, EventArgs.Empty)
            ' Masking with 256 returns 256 only when the flag is set.
            Assert.Equal(256L, CLng(c.Scalar("SELECT Options & 256 FROM ParentCategories WHERE ID = " & pcat.ID)))
            Assert.Equal("1,2", CStr(c.Scalar("SELECT GROUP_CONCAT(Position) FROM (SELECT Position FROM CategoriesOfPictures WHERE CategoryID = " & pcat.CategoryID & " ORDER BY Position)")))
            ' Numbering with "Yes": the names and the files get the position in front.
            Catalogue.Answer("MessageBoxForm", DialogResult.Yes)
            Catalogue.Invoke(c.Tree, "cmnuSlideShowNumber_Click", c.Tree, EventArgs.Empty)
            Dim first = CStr(c.Scalar("SELECT Name FROM Pictures p JOIN CategoriesOfPictures o ON o.PictureID = p.ID WHERE o.Position = 1"))
            ' Position 1 is written as a five-digit prefix.
            Assert.StartsWith("_00001_", first)
            ' The file on disk in the Trip folder is renamed too.
            Assert.True(File.Exists(Path.Combine(c.Dir, "Trip", first)))
        End Using
    End Sub

    <Fact>
    Public Sub Search_LikeAndWholeWordRegexp()
        Using c As New Catalogue
            c.InsertFolder(c.MakeTrip(), c.RootPCat, "sunset at sea", "")
            ' All three pictures have the comment "sunset at sea"; a plain search for "sun"
            ' matches inside "sunset".
            c.DB.FilldsPPTSearch("", "", "sun", "")
            Assert.Equal(3, c.DB.Pictures.Count)
            ' As a whole word, "sun" matches nothing.
            c.DB.FilldsPPTSearch("", "", "sun", "", blnWholeWord:=True)
            Assert.Equal(0, c.DB.Pictures.Count)
            ' Whole-word search ignores case here: "SEA" finds "sea".
            c.DB.FilldsPPTSearch("", "", "SEA", "", blnWholeWord:=True)
            Assert.Equal(3, c.DB.Pictures.Count)
            ' Searching "Beach" in the first field finds only the one picture of the Beach
            ' category.
            c.DB.FilldsPPTSearch("Beach", "", "", "", blnWholeWord:=True)
            Assert.Equal(1, c.DB.Pictures.Count)
            ' Pictures inserted today fall in a range around today and not in a range starting
            ' tomorrow.
            c.DB.FilldsPPTSearch("", "", "sea", "", Today.AddDays(-1), Today.AddDays(1))
            Assert.Equal(3, c.DB.Pictures.Count)
            c.DB.FilldsPPTSearch("", "", "sea", "", Today.AddDays(1), Today.AddDays(2))
            Assert.Equal(0, c.DB.Pictures.Count)
            c.DB.FilldsPPTSearch("", "", "", "")
            ' Rows with negative IDs, such as the root picture -1, are left out of the count.
            Assert.Equal(3, c.DB.Pictures.Select("ID >= 0").Length)
        End Using
    End Sub

    <Fact>
    Public Sub ImportDatabase_BringsTheOtherCategoriesAndPictures()
        ' A second catalogue supplies the data to import.
        Using c As New Catalogue, other As New Catalogue
            other.InsertFolder(other.MakeTrip(), other.RootPCat)
            ' The import's data set reads the other file but is bound to this catalogue's tree and
            ' list.
            Using import As New dsPP(other.File, c.Tree, c.List)
                import.FilldsPPT(True)
                c.DB.ImportDatabase(import)
            End Using
            ' The three imported pictures, not counting the root row -1.
            Assert.Equal(3L, CLng(c.Scalar("SELECT COUNT(*) FROM Pictures WHERE ID >= 0")))
            ' This catalogue had no Beach, so exactly one arrives.
            Assert.Equal(1L, CLng(c.Scalar("SELECT COUNT(*) FROM Categories WHERE Name = 'Beach'")))
            Assert.Equal(3L, CLng(c.Scalar("SELECT COUNT(DISTINCT PictureID) FROM Thumbs")))
        End Using
    End Sub

    <Fact>
    Public Sub Favourites_SavedInAFolder()
        Using c As New Catalogue
            ' As frmMain.InitFav does.
            Dim root = c.DB.FavFolder.FindByID(-1)
            ' New folders get the next free ID and hang under the root folder -1.
            Dim folder = c.DB.FavFolder.AddFavFolderRow(c.DB.getNextMaxFavFolderID(Nothing), "Old", root)
            c.DB.UpdateDTFavFolder(Nothing, New dsPP.FavFolderRow() {folder}, True)
            Dim fav = c.DB.Favorites.AddFavoritesRow(folder, c.DB.getNextMaxFavID(Nothing), "/pics/a.jpg", c.DB.Pictures.FindByID(-1), "")
            c.DB.UpdateDTFavorites(Nothing, New dsPP.FavoritesRow() {fav}, True)
            ' The saved favourite is found in its folder and in the file.
            Assert.Single(c.DB.GetFavoritesOfFolder(folder))
            Assert.Equal("/pics/a.jpg", CStr(c.Scalar("SELECT File FROM Favorites WHERE FolderID = " & folder.ID)))
            ' Changing a saved favourite and saving again updates its row.
            fav.NodePath = "Trip"
            c.DB.UpdateDTFavorites(Nothing, New dsPP.FavoritesRow() {fav}, True)
            Assert.Equal("Trip", CStr(c.Scalar("SELECT NodePath FROM Favorites WHERE ID = " & fav.ID)))
            ' A failed save (its ID taken in the file meanwhile) keeps a pending category edit.
            Dim cat = c.DB.Categories.FindByID(0)
            cat.Name = "Renamed"
            Dim id = c.DB.getNextMaxFavID(Nothing)
            ' The ID is taken in the file behind the data set's back, so saving twin hits a
            ' duplicate.
            c.Scalar("INSERT INTO Favorites (ID, File) VALUES (" & id & ", '/pics/b.jpg')")
            Dim twin = c.DB.Favorites.AddFavoritesRow(folder, id, "/pics/b.jpg", c.DB.Pictures.FindByID(-1), "")
            Assert.Throws(Of ApplicationException)(Sub() c.DB.UpdateDTFavorites(Nothing, New dsPP.FavoritesRow() {twin}, True))
            ' The category rename made before the failed save is still there.
            Assert.Equal("Renamed", cat.Name)
        End Using
    End Sub

    <Fact>
    Public Sub PictureProps_SavesTheEditedFields()
        Using c As New Catalogue
            c.InsertFolder(c.MakeTrip(), c.RootPCat)
            c.List.LoadCategory(c.PCat("Trip"), False, 0)
            Dim item = CType(c.List.Items(0), clsPictureDataListview.DataLVItem)
            item.Selected = True
            Dim usable As Boolean
            ' The setup runs inside the open dialog: it records whether OK can be selected, then
            ' edits the fields.
            Catalogue.Answer("frmPictureProps", DialogResult.OK, Sub(f)
                                                                   usable = Catalogue.Ctl(f, "OK_Button").CanSelect
                                                                   Catalogue.Ctl(f, "txtComment").Text = "edited"
                                                                   Catalogue.Ctl(f, "txtName").Text = "Pier.jpg"
                                                               End Sub)
            ' One selected picture opens the single-picture properties dialog.
            Catalogue.Invoke(c.List, "cmnuProperties_Click", c.List, EventArgs.Empty)
            Assert.True(usable, "the form is disabled")
            Assert.Equal("edited", CStr(c.Scalar("SELECT Comment FROM Pictures WHERE ID = " & item.PictureRow.ID)))
            Assert.Equal("Pier.jpg", CStr(c.Scalar("SELECT Name FROM Pictures WHERE ID = " & item.PictureRow.ID)))
            ' A stored position above 1000 is shown.
            c.DB.ExecuteCommand("UPDATE CategoriesOfPictures SET Position = 1500 WHERE ID = " & item.CatOPicsRow.ID, Nothing)
            ' The in-memory row gets the same value and is accepted, so it is not seen as a
            ' pending change.
            item.CatOPicsRow.Position = 1500
            item.CatOPicsRow.AcceptChanges()
            Dim shown As Decimal
            ' Cancel leaves the data alone; only the shown position is read.
            Catalogue.Answer("frmPictureProps", DialogResult.Cancel, Sub(f) shown = CType(Catalogue.Ctl(f, "nudPosition"), NumericUpDown).Value)
            Catalogue.Invoke(c.List, "cmnuProperties_Click", c.List, EventArgs.Empty)
            Assert.Equal(1500D, shown)
        End Using
    End Sub

    <Fact>
    Public Sub BulkUpdate_SetsTheCommentOfTheSelectedPictures()
        Using c As New Catalogue
            c.InsertFolder(c.MakeTrip(), c.RootPCat, "old", "kept")
            c.List.LoadCategory(c.PCat("Trip"), False, 0)
            c.List.Items(0).Selected = True
            c.List.Items(1).Selected = True
            Catalogue.Answer("frmBulkUpdate", DialogResult.OK, Sub(f) Catalogue.Ctl(f, "txtComment").Text = "bulk")
            ' With two pictures selected, properties opens the bulk-update dialog instead.
            Catalogue.Invoke(c.List, "cmnuProperties_Click", c.List, EventArgs.Empty)
            Assert.Equal("bulk,bulk", CStr(c.Scalar("SELECT GROUP_CONCAT(Comment) FROM Pictures WHERE Name IN ('a.jpg', 'b.jpg')")))
            ' Only the comment is changed; the description keeps its inserted value.
            Assert.Equal("kept,kept", CStr(c.Scalar("SELECT GROUP_CONCAT(Description) FROM Pictures WHERE Name IN ('a.jpg', 'b.jpg')")))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateFolder_AddsNewPicturesOfTheFolder()
        Using c As New Catalogue
            Dim trip = c.MakeTrip()
            c.InsertFolder(trip, c.RootPCat)
            ' A new picture appears in the folder after the first insert.
            Catalogue.MakePicture(Path.Combine(trip, "d.jpg"))
            c.Tree.SelectedNode = c.Tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "Trip")
            ' Without recursion only Trip's own folder is rescanned.
            Catalogue.Answer("frmUpdateFolder", DialogResult.OK, Sub(f) CType(Catalogue.Ctl(f, "chkRecurse"), CheckBox).Checked = False)
            Catalogue.Invoke(c.Tree, "cmnuUpdate_Click", c.Tree, EventArgs.Empty)
            Assert.Equal(3L, CLng(c.Scalar("SELECT COUNT(*) FROM CategoriesOfPictures WHERE CategoryID = " & c.PCat("Trip").CategoryID)))
            ' The list is reloaded and shows the third picture.
            Assert.Equal(3, c.List.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateFolder_WithSubFoldersKeepsOneNodeEach()
        Using c As New Catalogue
            c.InsertFolder(c.MakeTrip(), c.RootPCat)
            Dim trip = c.Tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "Trip")
            c.Tree.SelectedNode = trip
            ' With the prompt off and recursion left as set, Beach is rescanned.
            Catalogue.Answer("frmUpdateFolder", DialogResult.OK, Sub(f) CType(Catalogue.Ctl(f, "chkPrompt"), CheckBox).Checked = False)
            Catalogue.Invoke(c.Tree, "cmnuUpdate_Click", c.Tree, EventArgs.Empty)
            ' Trip still has its single Beach node, not a duplicate.
            Assert.Equal(1, trip.Nodes.Count)
        End Using
    End Sub

End Class
