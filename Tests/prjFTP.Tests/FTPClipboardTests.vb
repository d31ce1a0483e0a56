' Tests clipboard copy, cut and paste of server pictures and folders by opening the list's and
' tree's context menus and clicking their items. Pictures move between the FTP and WebDAV run
' folders of one FTPHost, and each step is checked on the server with FileExists. A copy or cut
' must run before the paste that uses it, and each paste target is selected or loaded first.
Imports LibBrabeTro.clsFTPWebDav

''' <summary>
''' Copy, cut and paste of server pictures and folders through the clipboard, from the list's and the tree's
''' context menus as they open.
''' </summary>
Partial Public Class FTPJobsTests

    ''' <summary>
    ''' The menu field and its Opening handler are looked up on c's base type, the program's class,
    ''' because c is a test subclass. The handler runs with the menu as sender, as when the menu
    ''' really opens; then the item is clicked by name and pending messages are processed.
    ''' </summary>
    Private Shared Sub Menu(c As Control, menuName As String, item As String)
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim m As ContextMenuStrip = CType(c.GetType.BaseType.GetField("_" & menuName, flags).GetValue(c), ContextMenuStrip)
        c.GetType.BaseType.GetMethod(menuName & "_Opening", flags).Invoke(c, {m, New ComponentModel.CancelEventArgs})
        m.Items(item).PerformClick()
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub CopyCutInList_AndCopyFolderInTree_PasteFromTheMenus_IntoAnotherServer()
        Using h As New FTPHost
            Dim ftp As FTPProps = h.Root(False)
            Dim dav As FTPProps = h.Root(True)
            Dim p As FTPProps = FTPHost.PutPicture(ftp, "clip.jpg")
            MakeDir(dav.FullUri, "in", dav.Credentials, True)
            Dim davIn As FTPProps = FTPHost.Child(dav, "in", False)
            Dim node = Function(f As FTPProps) As TreeNode
                           Dim n As TreeNode = h.TV.Nodes.Find("ftp://", True)(0).Nodes.Add(f.Credentials.UserName & "@" & f.FullUri.ToString, f.Folder)
                           n.Tag = f
                           Return n
                       End Function
            ' Reloads the FTP run folder so p is listed, then selects it by its "user@fulluri"
            ' key.
            Dim pick = Sub()
                           h.LV.LoadFTPDir(ftp, True)
                           h.LV.Items(p.Credentials.UserName & "@" & p.FullUri.ToString).Selected = True
                       End Sub
            pick()
            Menu(h.LV, "CMnuPPFTPListview", "CMnuCopy")
            h.TV.SelectedNode = node(dav)
            Menu(h.TV, "CMnuPPFTPFolder", "cmnuPaste")
            Assert.True(FileExists(dav, "clip.jpg"))
            ' A copy leaves the source picture in place.
            Assert.True(FileExists(p, ""))
            pick()
            Menu(h.LV, "CMnuPPFTPListview", "CMnuCut")
            h.LV.LoadFTPDir(davIn, True)
            Menu(h.LV, "CMnuPPFTPListview", "CMnuPaste")
            Assert.True(FileExists(davIn, "clip.jpg"))
            ' A cut followed by a paste removes the source picture.
            Assert.False(FileExists(p, ""))
            ' A folder copied in the tree is pasted with its pictures into the FTP server's folder.
            h.TV.SelectedNode = node(davIn)
            ' Copies the WebDAV "in" folder, which now holds clip.jpg.
            Menu(h.TV, "CMnuPPFTPFolder", "cmnuCopy")
            h.TV.SelectedNode = node(ftp)
            Menu(h.TV, "CMnuPPFTPFolder", "cmnuPaste")
            Assert.True(FileExists(FTPHost.Child(ftp, "in", False), "clip.jpg"))
        End Using
    End Sub

    <Fact>
    Public Sub CutInList_PasteInAnotherFolderOfTheSameServer_MovesThePicture()
        Using h As New FTPHost
            Dim ftp As FTPProps = h.Root(False)
            ftp.Passive = False ' the logon form's default
            Dim p As FTPProps = FTPHost.PutPicture(ftp, "mv.jpg")
            MakeDir(ftp.FullUri, "in", ftp.Credentials, True)
            Dim ftpIn As FTPProps = FTPHost.Child(ftp, "in", False)
            h.LV.LoadFTPDir(ftp, True)
            h.LV.Items(p.Credentials.UserName & "@" & p.FullUri.ToString).Selected = True
            Menu(h.LV, "CMnuPPFTPListview", "CMnuCut")
            h.LV.LoadFTPDir(ftpIn, True)
            ' The time is taken just before the paste so the check below can tell a hang from slow
            ' work.
            Dim t As Date = Now
            Menu(h.LV, "CMnuPPFTPListview", "CMnuPaste")
            Assert.True(Now - t < TimeSpan.FromSeconds(20), "paste hung") ' a hung FTP reply ends only with the request's 100 s timeout
            Assert.True(FileExists(ftpIn, "mv.jpg"))
            Assert.False(FileExists(p, ""))
        End Using
    End Sub
End Class
