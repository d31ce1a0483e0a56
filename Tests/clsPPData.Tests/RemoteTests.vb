' Tests inserting remote folders into the catalogue against the local test servers. Each test
' makes a uniquely named folder under the server's root on disk and fills it with generated
' pictures. It then inserts the folder through the catalogue tree and checks the resulting
' database rows and, for the drop, the list view. Server settings come from Env. The folder on
' disk is removed in Finally whether the asserts pass or not.
Imports System.Net

''' <summary>Inserting a WebDAV folder, from the local test servers (.ci/servers, /tmp/brabetro-servers.env).</summary>
Public Class RemoteTests

    ''' <summary>
    ''' Takes the first line of the fixed env file that starts with "BRABETRO_" &amp; name &amp;
    ''' "=", and returns the text between that "=" and the next one. For example, the line
    ''' "BRABETRO_DAV_USER=u" with name "DAV_USER" gives "u". First throws if no line matches.
    ''' </summary>
    Private Shared Function Env(name As String) As String
        Return IO.File.ReadAllLines("/tmp/brabetro-servers.env").First(Function(l) l.StartsWith("BRABETRO_" & name & "=")).Split("="c)(1)
    End Function

    <Fact>
    Public Sub InsertWebDavFolder_CategoryWithItsPicturesAndThumbs()
        Using c As New Catalogue
            ' Eight hex characters of a fresh GUID keep each run's folder and category name apart,
            ' so the lookups by Name below find only this test's rows.
            Dim name = "ppdata_" & Guid.NewGuid().ToString("N").Substring(0, 8)
            ' The folder is made directly in the directory the WebDAV server serves, so it and its
            ' picture are on the server without any upload.
            Dim onDisk = Path.Combine(Env("DAV_ROOT"), name)
            Directory.CreateDirectory(onDisk)
            Try
                Catalogue.MakePicture(Path.Combine(onDisk, "r.jpg"))
                Dim cred As New NetworkCredential(Env("DAV_USER"), Env("DAV_PASS"))
                ' The trailing slash is trimmed before the URI is built; the folder props on the
                ' next line use this server's FullUri as their base and the run name as their
                ' folder.
                Dim server As New clsFTPWebDav.FTPProps(New Uri(Env("DAV_URL").TrimEnd("/"c)), "", "", cred, True, False, Nothing)
                Dim folder As New clsFTPWebDav.FTPProps(server.FullUri, "", name, cred, True, False, Nothing)
                ' The folder's file info is read from the server before insertion, unlike the FTP
                ' drop test below, whose server node carries none.
                folder.extFileInfo = clsFTPWebDav.FileExistsExt(folder, "")
                ' InsertFolder is reached by name through Catalogue.Invoke and inserts the folder
                ' under the catalogue's root category.
                Catalogue.Invoke(c.Tree, "InsertFolder", folder, c.RootPCat, True, False, True, False, "", "", True, Nothing)
                ' The new category takes the folder's name, which is what makes this lookup work.
                Dim catID = CLng(c.Scalar("SELECT ID FROM Categories WHERE Name = '" & name & "'"))
                ' Exactly the one picture, r.jpg, is linked to the new category.
                Assert.Equal(1L, CLng(c.Scalar("SELECT COUNT(*) FROM CategoriesOfPictures WHERE CategoryID = " & catID)))
                ' The stored file path ends in the run folder and the picture name, so the picture
                ' is recorded at its remote location.
                Assert.EndsWith(name & "/r.jpg", CStr(c.Scalar("SELECT File FROM Pictures WHERE Name = 'r.jpg'")))
                ' Distinct PictureID counts pictures that have thumbs, whatever number of thumb
                ' rows each has; one means the single picture got them.
                Assert.Equal(1L, CLng(c.Scalar("SELECT COUNT(DISTINCT PictureID) FROM Thumbs")))
            Finally
                Directory.Delete(onDisk, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DropFTPServerNode_CopyInsertsItsFolderAndSubfolderWithPictures()
        Using c As New Catalogue
            Dim name = "ppdata_" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim onDisk = Path.Combine(Env("FTP_ROOT"), name)
            ' Creating the "sub" path also creates the run folder above it.
            Directory.CreateDirectory(Path.Combine(onDisk, "sub"))
            Try
                Catalogue.MakePicture(Path.Combine(onDisk, "a.jpg"))
                Catalogue.MakePicture(Path.Combine(onDisk, "b.jpg"))
                Catalogue.MakePicture(Path.Combine(onDisk, "sub", "c.jpg"))
                ' As the FTP tree tags the node of a server logged on to with this folder (no file info).
                Dim server As New clsFTPWebDav.FTPProps(New Uri("ftp://" & Env("FTP_HOST") & ":" & Env("FTP_PORT") & "/" & name), "", "", New NetworkCredential(Env("FTP_USER"), Env("FTP_PASS")), True, False, Nothing)
                ' The drop target is the tree's first root node; its bounds give the drop point
                ' below.
                Dim root = c.Tree.Nodes(0)
                c.Tree.SelectedNode = root
                ' Reads a non-public instance property of the tree by name; it reaches the
                ' copy/move menu and its copy item.
                Dim field = Function(n As String) c.Tree.GetType().GetProperty(n, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(c.Tree)
                ' The drop shows the copy/move menu and waits in it. This timer polls on the UI
                ' thread every 100 ms and clicks Copy once the menu is visible, stopping first so
                ' it clicks only once.
                Dim menu As New Timer With {.Interval = 100}
                AddHandler menu.Tick, Sub()
                                          If Not CType(field("cmnuCopyMove"), ContextMenuStrip).Visible Then Exit Sub
                                          menu.Stop()
                                          CType(field("cmnuCopy"), ToolStripItem).PerformClick()
                                      End Sub
                menu.Start()
                ' The insert form that the copy opens is answered OK with chkPrompt cleared.
                Catalogue.Answer("frmInsertFolder", DialogResult.OK, Sub(f) CType(Catalogue.Ctl(f, "chkPrompt"), CheckBox).Checked = False)
                Dim p = c.Tree.PointToScreen(New Point(root.Bounds.X + 5, root.Bounds.Y + 5))
                ' The data is keyed by the FTPProps type name and holds a one-server list, as a
                ' node dragged from the FTP tree carries.
                Dim data As New DataObject(GetType(clsFTPWebDav.FTPProps).ToString, New List(Of clsFTPWebDav.FTPProps) From {server})
                ' The drop handler is called directly with screen coordinates inside the root
                ' node, allowing copy or move.
                Catalogue.Invoke(c.Tree, "clsTVDragDrop", c.Tree, New DragEventArgs(data, 0, p.X, p.Y, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None))
                menu.Dispose()
                ' The "sub" category is recorded with the run folder's category as its parent.
                Assert.Equal(1L, CLng(c.Scalar("SELECT COUNT(*) FROM ParentCategories p JOIN Categories k ON k.ID = p.CategoryID JOIN Categories t ON t.ID = p.ParentCategoryID WHERE k.Name = 'sub' AND t.Name = '" & name & "'")))
                ' The count covers the whole table, so the expected 3 (a, b and c) relies on the
                ' new Catalogue starting with no links.
                Assert.Equal(3L, CLng(c.Scalar("SELECT COUNT(*) FROM CategoriesOfPictures")))
                ' Selecting the new node under root loads its pictures into the list.
                c.Tree.SelectedNode = root.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = name)
                ' Only a.jpg and b.jpg are listed here, because c.jpg belongs to the "sub"
                ' category.
                Assert.Equal(2, c.List.Items.Count)
                ' A non-negative ImageIndex shows each listed item got an image.
                Assert.All(c.List.Items.Cast(Of ListViewItem), Sub(i) Assert.True(i.ImageIndex >= 0, "no thumbnail"))
            Finally
                Directory.Delete(onDisk, True)
            End Try
        End Using
    End Sub

End Class
