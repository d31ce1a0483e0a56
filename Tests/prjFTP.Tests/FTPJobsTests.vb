' Tests the FTP/WebDAV tree and list view jobs against the local servers. Each test runs in its
' own FTPHost, whose run folder keeps its files apart. Theories run once for FTP (False) and once
' for WebDAV (True). Many tests read the undo entry the job recorded through LastUndo, so that job
' must be the last to record one. Message boxes the program shows are closed by the host and fail
' the test when it is disposed, unless the test clears them.
Imports System.IO
Imports System.Threading
Imports LibBrabeTro
Imports LibBrabeTro.clsFTPWebDav

''' <summary>
''' The jobs of the FTP/WebDAV tree and list view against the local servers of .ci/servers.
''' </summary>
Public Class FTPJobsTests

    ''' <summary>
    ''' Collects the items' Text in list order; the exact-array assert after the rename depends on
    ''' that order.
    ''' </summary>
    Private Shared Function ListedNames(lv As clsPictureFTPListview) As List(Of String)
        Dim l As New List(Of String)
        For Each i As ListViewItem In lv.Items
            l.Add(i.Text)
        Next
        Return l
    End Function

    ''' <summary>
    ''' Returns the newest entry of the global undo list; with an empty list the index is -1 and the
    ''' call throws.
    ''' </summary>
    Private Shared Function LastUndo() As clsUndo
        Return ClsGlobal.Undo(ClsGlobal.Undo.Count - 1)
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AddServer_ThroughLogonForm_SavesEncryptedPassword_ReloadsAndBrowsesIt(dav As Boolean)
        Dim url As String = FTPHost.ServerUrl(dav)
        Dim cred As Net.NetworkCredential = FTPHost.Cred(dav)
        Dim entry As String = Nothing
        Dim run As FTPProps
        Using h As New FTPHost
            run = h.Root(dav)
            MakeDir(run.FullUri, "sub1", run.Credentials, True)
            Dim ftpRoot As TreeNode = h.TV.Nodes.Find("ftp://", True)(0)
            ftpRoot.Expand()
            If ftpRoot.Nodes.Count > 0 Then h.TV.ClickNode(ftpRoot) ' with servers listed, the first click after expanding only clears the last expanded node
            Using FTPHost.Answer(Of frmLogonFTP)(
                Sub(f)
                    FTPHost.Ctl(Of CheckBox)(f, "chkWebDav").Checked = dav
                    FTPHost.Ctl(Of CheckBox)(f, "chkPassive").Checked = True
                    FTPHost.Ctl(Of TextBox)(f, "txtServer").Text = url
                    FTPHost.Ctl(Of TextBox)(f, "txtUserName").Text = cred.UserName
                    FTPHost.Ctl(Of TextBox)(f, "txtPassword").Text = cred.Password
                    FTPHost.Ctl(Of Button)(f, "OK").PerformClick()
                End Sub)
                h.TV.ClickNode(ftpRoot)
            End Using
            ' Saved servers are listed by entry name under "FTPServer", and each entry has its own
            ' section; the entry whose UserName matches is taken, the last one winning if several
            ' match.
            For Each e As String In ClsGlobal.EnumSetting("PhotoPrinter", "FTPServer")
                Dim s As String = ClsGlobal.GetSetting("PhotoPrinter", "FTPServer", e, "", "")
                If ClsGlobal.GetSetting("PhotoPrinter", s, "UserName", "", "") = cred.UserName Then entry = s
            Next
            Assert.NotNull(entry)
            Dim saved As String = ClsGlobal.GetSetting("PhotoPrinter", entry, "Password", "", "")
            Assert.NotEqual("", saved)
            ' The stored password must be non-empty and must not hold the plain password.
            Assert.DoesNotContain(cred.Password, saved)
            ' Tree nodes for servers are named "user@address", so the same key built from the
            ' saved Address finds the node.
            Dim key As String = cred.UserName & "@" & ClsGlobal.GetSetting("PhotoPrinter", entry, "Address", "", "")
            ' The new node is found under its "user@address" key at once, not only after a restart.
            Assert.Equal(key, h.TV.Nodes.Find(key, True)(0).Name)
            ' Selected in the same session, it lists its folder (this run's folder in it), as frmMain loads it.
            Dim selected As FTPProps = Nothing
            ' FTPFolderSelected is raised when a node is selected; its props are captured to load
            ' the list as frmMain does.
            AddHandler h.TV.FTPFolderSelected, Sub(s, e) selected = e.ftpProps
            h.TV.SelectedNode = h.TV.Nodes.Find(key, True)(0)
            ' If the event did not fire, selected stays Nothing here.
            h.LV.LoadFTPDir(selected, True)
            Assert.Contains(h.Run, ListedNames(h.LV))
        End Using
        ' The settings path is set in FTPHost's Shared constructor, which runs once per process,
        ' so this second host reads the server saved by the first.
        Try
            Using h As New FTPHost
                Dim node As TreeNode = Nothing
                For Each n As TreeNode In h.TV.Nodes.Find("ftp://", True)(0).Nodes
                    If n.Name.StartsWith(cred.UserName & "@") Then node = n
                Next
                Dim p As FTPProps = DirectCast(node.Tag, FTPProps)
                ' The password read back from the saved settings equals the plain one.
                Assert.Equal(cred.Password, p.Credentials.Password)
                Assert.Equal(New Uri(url).Host, p.ServerUri.Host)
                ' Browse: the server's folders are listed below it, a folder's subfolders when it is expanded.
                node.Expand()
                ' Expanding a node lists its folders as children keyed "user@fulluri".
                Dim runNode As TreeNode = node.Nodes(cred.UserName & "@" & run.FullUri.ToString)
                runNode.Expand()
                Dim selected As FTPProps = Nothing
                AddHandler h.TV.FTPFolderSelected, Sub(s, e) selected = e.ftpProps
                h.TV.SelectedNode = runNode.Nodes(cred.UserName & "@" & FTPHost.Child(run, "sub1", False).FullUri.ToString)
                ' GetFile of the selected folder's props gives the folder name.
                Assert.Equal("sub1", selected.GetFile)
            End Using
        Finally
            ' The saved entry and its listing under "FTPServer" are removed whether or not the
            ' asserts passed.
            ClsGlobal.DeleteSetting("PhotoPrinter", entry, "")
            ClsGlobal.DeleteSetting("PhotoPrinter", "FTPServer", entry)
        End Try
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub LoadFTPDir_ListsPicturesAndFoldersWithThumbnails(dav As Boolean)
        Using h As New FTPHost
            Dim root As FTPProps = h.Root(dav)
            ' The pictures are uploaded out of name order; the asserts use Contains, so listing
            ' order does not matter.
            FTPHost.PutPicture(root, "b.jpg")
            FTPHost.PutPicture(root, "a.jpg")
            MakeDir(root.FullUri, "folder", root.Credentials, True)
            h.LV.LoadFTPDir(root, True)
            Dim names As List(Of String) = ListedNames(h.LV)
            Assert.Contains("a.jpg", names)
            Assert.Contains("b.jpg", names)
            Assert.Contains("folder", names)
            ' List items are keyed "user@fulluri" of the file.
            Dim pic As ListViewItem = h.LV.Items(root.Credentials.UserName & "@" & FTPHost.Child(root, "a.jpg").FullUri.ToString)
            ' DrawLVItem is forced so the thumbnail is made now rather than when the item scrolls
            ' into view.
            h.LV.DrawLVItem(pic, True)
            Assert.True(pic.ImageIndex > 2, "thumbnail drawn")
            ' The thumbnail the program made is kept on the server next to the picture.
            Assert.True(FileExists(root, GetThumbFileName(FTPHost.Child(root, "a.jpg"))))
        End Using
    End Sub

    <Fact>
    Public Sub Drop_LocalPicture_UploadsListsAndRecordsUndo()
        Using h As New FTPHost
            Dim root As FTPProps = h.Root(False)
            h.LV.LoadFTPDir(root, True)
            ' The run id in the local file name keeps it apart from other runs in the shared temp
            ' folder.
            Dim local As String = Path.Combine(Path.GetTempPath, h.Run & "-up.jpg")
            FTPHost.Picture().Save(local, Imaging.ImageFormat.Jpeg)
            ' The undo count is taken before the drop so exactly one new entry can be checked.
            Dim undos As Integer = ClsGlobal.Undo.Count
            Dim data As New DataObject(DataFormats.FileDrop, New String() {local})
            ' The user picks "copy" in the copy/move menu that the drop shows.
            Dim tm As New Windows.Forms.Timer With {.Interval = 100}
            ' The drop waits in the copy/move menu; the timer clicks its first item once the menu
            ' is visible.
            AddHandler tm.Tick, Sub()
                                    If h.LV.CopyMoveMenu.Visible Then tm.Stop() : h.LV.CopyMoveMenu.Items(0).PerformClick()
                                End Sub
            tm.Start()
            ' Drop returns only after the menu is answered and the upload finishes, so the timer
            ' can be disposed right after.
            h.LV.Drop(New DragEventArgs(data, 0, 10, 10, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.Copy))
            tm.Dispose()
            Dim up As FTPProps = FTPHost.Child(root, Path.GetFileName(local))
            Assert.True(FileExists(up, ""))
            Assert.Contains(Path.GetFileName(local), ListedNames(h.LV))
            Assert.Equal(undos + 1, ClsGlobal.Undo.Count)
            Assert.Equal(clsUndo.EnumActionType.Create, LastUndo.ActionType)
            h.LV.UploadFile(local, root) ' the name is taken now, so it goes up under a copy name
            ' LastUndo is now the second upload's entry; its file name differs from the first and
            ' is the one listed.
            Assert.NotEqual(Path.GetFileName(local), LastUndo.ftpPropsOrig.File)
            Assert.Contains(LastUndo.ftpPropsOrig.File, ListedNames(h.LV))
        End Using
    End Sub

    <Fact>
    Public Sub DropServerItemOnLocalFolder_Downloads_AndDoubleClickOpensViewer()
        Using h As New FTPHost
            Dim root As FTPProps = h.Root(True)
            Dim p As FTPProps = FTPHost.PutPicture(root, "get.jpg")
            Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, h.Run)).FullName
            Dim data As New DataObject
            ' The data is keyed by the FTPProps type, the format InsertDataObject reads.
            data.SetData(GetType(FTPProps), New List(Of FTPProps) From {p})
            ' A copy into a local folder downloads the file; 64 is Picture's default width, so the
            ' download holds the uploaded picture.
            h.TV.InsertDataObject(data, ClsGlobal.enumCopyMove.copy, dir)
            Using img As Image = Image.FromFile(Path.Combine(dir, "get.jpg"))
                Assert.Equal(64, img.Width)
            End Using

            h.LV.LoadFTPDir(root, True)
            Dim item As ListViewItem = h.LV.Items(p.Credentials.UserName & "@" & p.FullUri.ToString)
            h.LV.DrawLVItem(item, True)
            ' SelImagePath is set to the item's key so the double click opens that item.
            h.LV.SelImagePath = item.Name
            Dim opened As ListViewItem = Nothing
            ' StartViewer fires from the double click; the handler records which item was selected
            ' then.
            AddHandler h.LV.StartViewer, Sub() opened = h.LV.SelLVItem
            h.LV.DoubleClickItem()
            Assert.Same(item, opened)
            ' A move whose download fails, of a listed item without a cached picture, shows the error and keeps the remote file.
            Dim keep As FTPProps = FTPHost.PutPicture(root, "keep.jpg")
            h.LV.LoadFTPDir(root, True)
            data.SetData(GetType(FTPProps), New List(Of FTPProps) From {keep})
            ' The dialog the move shows is answered Yes by pressing btnYes.
            Using FTPHost.Answer(Of dlgYesNoAlways)(Sub(d) FTPHost.Ctl(Of Button)(d, "btnYes").PerformClick())
                ' The target subfolder "missing" does not exist, so the download fails.
                h.TV.InsertDataObject(data, ClsGlobal.enumCopyMove.Move, Path.Combine(dir, "missing"))
            End Using
            Assert.True(FileExists(keep, ""))
            ' Exactly one message, the error, is expected; clearing it stops Dispose from failing
            ' the test.
            Assert.Equal(1, h.Messages.Count) : h.Messages.Clear()
            ' So does one whose download the server refuses, which returns False without throwing.
            Dim locked As FTPProps = FTPHost.PutPicture(root, "locked.jpg")
            ' chmod 000 on the file in the WebDAV server's directory on disk makes the server
            ' refuse to send it.
            Process.Start("chmod", "000 " & Path.Combine(FTPHost.Env("DAV_ROOT"), h.Run, "locked.jpg")).WaitForExit()
            data.SetData(GetType(FTPProps), New List(Of FTPProps) From {locked})
            Using FTPHost.Answer(Of dlgYesNoAlways)(Sub(d) FTPHost.Ctl(Of Button)(d, "btnYes").PerformClick())
                h.TV.InsertDataObject(data, ClsGlobal.enumCopyMove.Move, dir)
            End Using
            Assert.True(FileExists(locked, ""))
            Assert.Equal(1, h.Messages.Count) : h.Messages.Clear()
            ' A folder that holds such a file stops with the error, and the remote folder is kept.
            MakeDir(root.FullUri, "lockdir", root.Credentials, True)
            Dim inLocked As FTPProps = FTPHost.PutPicture(FTPHost.Child(root, "lockdir", False), "x.jpg")
            Process.Start("chmod", "000 " & Path.Combine(FTPHost.Env("DAV_ROOT"), h.Run, "lockdir", "x.jpg")).WaitForExit()
            data.SetData(GetType(FTPProps), New List(Of FTPProps) From {FTPHost.Child(root, "lockdir", False)})
            Using FTPHost.Answer(Of dlgYesNoAlways)(Sub(d) FTPHost.Ctl(Of Button)(d, "btnYes").PerformClick())
                ' For a folder, the refused file's error leaves InsertDataObject as a
                ' WebException.
                Assert.ThrowsAny(Of Net.WebException)(Sub() h.TV.InsertDataObject(data, ClsGlobal.enumCopyMove.Move, dir))
            End Using
            Assert.True(FileExists(inLocked, ""))
        End Using
    End Sub

    <Fact>
    Public Sub LabelEdit_RenamesOnServer_AndRecordsUndo()
        Using h As New FTPHost
            Dim root As FTPProps = h.Root(False)
            FTPHost.PutPicture(root, "old.jpg")
            h.LV.LoadFTPDir(root, True)
            Dim item As ListViewItem = h.LV.Items(root.Credentials.UserName & "@" & FTPHost.Child(root, "old.jpg").FullUri.ToString)
            ' The after-edit handler is called directly with the item's index and the new label,
            ' as when an edit ends.
            h.LV.ucPictureListview_AfterLabelEdit(h.LV, New LabelEditEventArgs(item.Index, "new.jpg"))
            Assert.False(FileExists(root, "old.jpg"))
            Assert.True(FileExists(root, "new.jpg"))
            Assert.Equal({"new.jpg"}, ListedNames(h.LV)) ' one entry, under the new name
            Assert.Equal(clsUndo.EnumActionType.Rename, LastUndo.ActionType)
            ' The rename's undo keeps the new name in ftpPropsBak.
            Assert.Equal("new.jpg", LastUndo.ftpPropsBak.File)
        End Using
    End Sub

    ''' <summary>A rename ended by a click on an empty spot (press and release at once, as xdotool sends them): the mouse then
    ''' crossing the list selects nothing, and Delete takes only the picture picked after it.</summary>
    <Fact>
    Public Sub LabelEdit_EndedByClickOnEmptySpot_LeavesNoRubberBand_DeleteTakesThePickedPicture()
        Using h As New FTPHost
            Dim root As FTPProps = h.Root(False)
            For Each n As String In {"a.jpg", "b.jpg", "c.jpg"}
                FTPHost.PutPicture(root, n)
            Next
            h.LV.LoadFTPDir(root, True)
            Dim b As ListViewItem = h.LV.Items(root.Credentials.UserName & "@" & FTPHost.Child(root, "b.jpg").FullUri.ToString)
            ' BeginEdit opens the label editor; DoEvents lets it appear before xdotool types into
            ' it.
            b.BeginEdit()
            Application.DoEvents()
            ' The edit point is centred low in item b's bounds, where the label editor sits. The
            ' empty spot is near the list's bottom-right corner, and the corner point is near its
            ' top-left.
            Dim edit As Point = h.LV.PointToScreen(New Point(b.Bounds.X + b.Bounds.Width \ 2, b.Bounds.Bottom - 5))
            Dim empty As Point = h.LV.PointToScreen(New Point(h.LV.ClientSize.Width - 10, h.LV.ClientSize.Height - 10))
            Dim corner As Point = h.LV.PointToScreen(New Point(2, 2))
            ' Three xdotool runs select the label's text, type the new name with 30 ms between
            ' keys, then click the empty spot. The mouse then crosses the list through the
            ' midpoint to the top-left corner, the path a left-over rubber band would follow.
            For Each args As String In {String.Format("mousemove {0} {1} sleep 0.3 key ctrl+a", edit.X, edit.Y), "type --delay 30 bren.jpg",
                                        String.Format("mousemove {0} {1} sleep 0.3 click 1 sleep 1 mousemove {2} {3} sleep 0.3 mousemove {4} {5} sleep 0.5", empty.X, empty.Y, (empty.X + corner.X) \ 2, (empty.Y + corner.Y) \ 2, corner.X, corner.Y)}
                Dim p = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False})
                ' The UI keeps processing messages while xdotool runs, so the form handles each
                ' input as it arrives.
                Do Until p.HasExited
                    Application.DoEvents()
                    Threading.Thread.Sleep(20)
                Loop
            Next
            Application.DoEvents()
            Assert.True(FileExists(root, "bren.jpg"), "renamed")
            ' Nothing got selected by the mouse crossing the list after the click.
            Assert.Equal(0, h.LV.SelectedItems.Count)
            b.Selected = True ' picked, as a right-click on it does
            ' The host's watch timer gives the delete confirmation this answer.
            h.Reply = DialogResult.Yes
            Menu(h.LV, "CMnuPPFTPListview", "cMnuDelete")
            Assert.False(FileExists(root, "bren.jpg"))
            Assert.True(FileExists(root, "a.jpg") AndAlso FileExists(root, "c.jpg"), "the others stay")
        End Using
    End Sub

    <Fact>
    Public Sub Delete_MovesPictureToBackup_AndRecordsUndo()
        Using h As New FTPHost
            Dim root As FTPProps = h.Root(True)
            Dim p As FTPProps = FTPHost.PutPicture(root, "del.jpg")
            h.LV.LoadFTPDir(root, True)
            ' Delete returns True on success, and the picture leaves both the server and the list.
            Assert.True(h.LV.Delete(p))
            Assert.False(FileExists(p, ""))
            Assert.DoesNotContain("del.jpg", ListedNames(h.LV))
            Dim u As clsUndo = LastUndo()
            Assert.Equal(clsUndo.EnumActionType.Delete, u.ActionType)
            Assert.True(FileExists(u.ftpPropsBak, ""), "backup kept for undo")
        End Using
    End Sub

    <Fact>
    Public Sub NewFolder_FromTreeMenu_CreatesFolderListsItAndRecordsUndo()
        Using h As New FTPHost
            Dim root As FTPProps = h.Root(False)
            Dim rootNode As TreeNode = h.TV.Nodes.Find("ftp://", True)(0).Nodes.Add(root.Credentials.UserName & "@" & root.FullUri.ToString, root.Folder)
            rootNode.Tag = root
            h.TV.SelectedNode = rootNode
            h.LV.LoadFTPDir(root, True)
            ' Answer of Form matches any visible modal form. It types into the last TextBox found
            ' and clicks each button whose DialogResult is OK.
            Using FTPHost.Answer(Of Form)(Sub(f)
                                              Dim t As TextBox = Nothing
                                              For Each c As Control In f.Controls
                                                  If TypeOf c Is TextBox Then t = c
                                              Next
                                              t.Text = "made"
                                              For Each c As Control In f.Controls
                                                  If TypeOf c Is Button AndAlso CType(c, Button).DialogResult = DialogResult.OK Then CType(c, Button).PerformClick()
                                              Next
                                          End Sub)
                ' The menu handler is called directly; it waits in the name form that the timer
                ' answers.
                h.TV.CMnuAddFolder_Click(h.TV, EventArgs.Empty)
            End Using
            Assert.Contains("made", ListDirectory(root)) ' FileExists gives False for an empty FTP folder (empty NLST)
            Assert.Contains("made", ListedNames(h.LV))
            Assert.Equal(clsUndo.EnumActionType.Create, LastUndo.ActionType)
        End Using
    End Sub

    <Fact>
    Public Sub CopyAndMove_WithinAndBetweenServers()
        Using h As New FTPHost
            Dim ftp As FTPProps = h.Root(False)
            Dim dav As FTPProps = h.Root(True)
            ' The "in" folder's props are built before the folder is made on the server.
            Dim ftpSub As FTPProps = FTPHost.Child(ftp, "in", False)
            MakeDir(ftp.FullUri, "in", ftp.Credentials, True)
            MakeDir(dav.FullUri, "in", dav.Credentials, True)
            Dim davSub As FTPProps = FTPHost.Child(dav, "in", False)
            Dim p As FTPProps = FTPHost.PutPicture(ftp, "c.jpg")
            h.LV.LoadFTPDir(ftp, True)

            ' p is copied twice before the moves below; the later move takes p itself from the FTP
            ' root.
            h.LV.Copy(p, ftpSub)                                ' within FTP
            Assert.True(FileExists(ftpSub, "c.jpg"))
            h.LV.Copy(p, dav)                                   ' FTP to WebDAV
            Assert.True(FileExists(dav, "c.jpg"))
            Assert.Equal(clsUndo.EnumActionType.Copy, LastUndo.ActionType)
            ' Move returns True on success.
            Assert.True(h.LV.Move(FTPHost.Child(dav, "c.jpg"), davSub))  ' within WebDAV (server-side MOVE)
            Assert.False(FileExists(dav, "c.jpg"))
            Assert.True(FileExists(davSub, "c.jpg"))
            Assert.Equal(clsUndo.EnumActionType.Move, LastUndo.ActionType)
            h.LV.Move(p, dav)                                   ' FTP to WebDAV: copy, then delete to backup
            Assert.True(FileExists(dav, "c.jpg"))
            Assert.False(FileExists(p, ""))
            ' CopyDir copies the FTP "in" folder, which holds c.jpg from the first copy, into the
            ' WebDAV root.
            Assert.True(h.LV.CopyDir(ftpSub, dav))              ' folder FTP to WebDAV
            Assert.True(FileExists(FTPHost.Child(dav, "in", False), "c.jpg"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateLVItem_FromAnotherThread_UpdatesTheItem()
        Using h As New FTPHost
            Dim root As FTPProps = h.Root(False)
            Dim p As FTPProps = FTPHost.PutPicture(root, "t.jpg")
            h.LV.LoadFTPDir(root, True)
            Dim result As ListViewItem = Nothing
            ' UpdateLVItem runs on a worker thread while the UI thread keeps processing messages
            ' instead of joining, so any call the worker makes onto the UI thread can run.
            Dim t As New Thread(Sub() result = h.LV.UpdateLVItem(p))
            t.Start()
            Do While t.IsAlive
                Application.DoEvents()
            Loop
            ' The result is the same item object as the one listed under p's key.
            Assert.Same(h.LV.Items(p.Credentials.UserName & "@" & p.FullUri.ToString), result)
        End Using
    End Sub

    <Fact>
    Public Sub SaveLVItem_EditedPicture_OverwritesOnServerAndListsItSaved()
        Using h As New FTPHost
            Dim root As FTPProps = h.Root(False)
            FTPHost.PutPicture(root, "s.jpg")
            h.LV.LoadFTPDir(root, True)
            Dim key As String = root.Credentials.UserName & "@" & FTPHost.Child(root, "s.jpg").FullUri.ToString
            Dim item As ListViewItem = h.LV.Items(key)
            ' The image is replaced with an 80-by-60 picture, so its width tells the saved upload
            ' from the 64-pixel original.
            CType(item.Tag, LVItemProps).Img = FTPHost.Picture(80, 60)
            ' The item is added to the unsaved collection so the save treats it as edited.
            h.LV.colUnsavedItems.Add(New clsCol.CheckedItem(item, Nothing, Nothing))
            h.LV.SaveLVItem(item, False, True, -1, key) ' as frmMain's save with overwrite passes the item's name
            Using img As Image = DownloadImage(FTPHost.Child(root, "s.jpg"))
                Assert.Equal(80, img.Width)
            End Using
            ' Saving removes the item from the unsaved collection.
            Assert.False(h.LV.colUnsavedItems.Contains(key), "no longer unsaved")
            Assert.NotSame(item, h.LV.Items(key)) ' listed again from the server
            Assert.Equal(clsUndo.EnumActionType.Change, LastUndo.ActionType)
            ' The undo entry's backup still exists on the server.
            Assert.True(FileExists(LastUndo.ftpPropsBak, ""), "old picture kept for undo")
        End Using
    End Sub

    <Fact>
    Public Sub InsertLVItem_SkipsEntriesOfAnotherUser()
        Using h As New FTPHost
            Dim root As FTPProps = h.Root(False)
            Dim p As FTPProps = FTPHost.PutPicture(root, "u.jpg")
            h.LV.LoadFTPDir(root, True)
            ' The list is cleared so both inserts start from an empty list.
            h.LV.Items.Clear()
            ' A clone with other credentials stands for the same file seen by another user.
            Dim other As FTPProps = p.Clone
            other.Credentials = New Net.NetworkCredential("someoneelse", "x")
            ' InsertLVItem returns Nothing for the other user's entry but an item for p itself.
            Assert.Null(h.LV.InsertLVItem(other))
            Assert.NotNull(h.LV.InsertLVItem(p))
        End Using
    End Sub
End Class
