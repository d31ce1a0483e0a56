' Handles the main form's folder history navigation and its cut and paste commands. Back and
' Forward move iFolder through the Folders history and reselect the matching node in the file
' tree, the picture-data tree or an FTP node. When no FTP node matches, they load the FTP
' directory straight into the list view. Cut records the selected list items or tree node in
' cutFileList and on the clipboard, and sets the flags that make Paste move rather than copy.
' Paste reads whichever clipboard format is present and copies or moves files, inserts an image,
' or downloads FTP items. Option Compare Text makes the = and <> string comparisons here ignore
' case.
Option Compare Text
Imports System.Drawing.Imaging
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports prjFTP.clsFTPFolderTreeview
Imports System.IO
Imports LibBrabeTro.clsUndo
Imports LibBrabeTro.clsFTPWebDav
Imports System.Net
Imports prjFTP.clsPictureFTPListview
Imports LibBrabeTro.clsCol
Imports dll.TWAIN
Imports clsPPData.clsPictureData
Imports clsPPData.clsPictureDataTreeview
Imports clsPPData.clsPictureDataListview
Imports clsPPData.clsPictureDataTreeview.PagetypeProps
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang
    ''' <summary>
    ''' Reset to empty by Back when it moves, and by Forward every time it runs.
    ''' </summary>
    Private LastFolder As String
    Friend WithEvents BackToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ForwardToolStripButton As System.Windows.Forms.ToolStripButton
    Private Sub BackToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BackToolStripButton.Click
        ' At the oldest entry nothing is navigated, but the button states below are still
        ' refreshed.
        If iFolder > 0 Then
            Try
                ' Stays True while the selection is changed below and is reset in Finally, even
                ' when an exception is thrown, so a node selected during history navigation can be
                ' told apart from a normal one.
                _blnDontAddFolder = True
                iFolder -= 1

                ' An entry holds either a local or picture-category path or, when Path is empty,
                ' FTP properties. An entry with neither throws.
                Dim sValue As String = Folders.Item(iFolder).Path
                Dim ftpProps As clsFTPWebDav.FTPProps = Folders.Item(iFolder).ftpProps
                Dim treenode As TreeNode
                Dim treeNodes As TreeNode()
                If Not String.IsNullOrEmpty(sValue) Then

                    ' Paths with the marker are picture-data categories. The first six characters,
                    ' the marker's length, are dropped and "Node" is prepended, so "#PCat#12" is
                    ' looked up as "Node12" in clsTVData. This assumes the marker starts the path.
                    If sValue.IndexOf("#PCat#") = -1 Then
                        treeNodes = Me.clsTV.Nodes.Find(sValue, True)
                        ' GetUpperBound(0) is -1 for an empty result, so a node is selected only
                        ' when Find matched something. The first match is used.
                        If treeNodes.GetUpperBound(0) <> -1 Then
                            treenode = treeNodes(0)
                            clsTV.Select()
                            clsTV.SelectedNode = treenode
                        End If
                    Else
                        treeNodes = Me.clsTVData.Nodes.Find("Node" & sValue.Substring(6), True)
                        If treeNodes.GetUpperBound(0) <> -1 Then
                            treenode = treeNodes(0)
                            clsTVData.Select()
                            clsTVData.SelectedNode = treenode
                        End If
                    End If
                ElseIf Not ftpProps Is Nothing Then
                    treeNodes = Me.clsTV.Nodes.Find(RemoveLastSlash(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString), True)
                    If treeNodes.GetUpperBound(0) <> -1 Then
                        treenode = treeNodes(0)
                        clsTV.Select()
                        clsTV.SelectedNode = treenode
                    Else
                        ' Without a matching node, the directory is listed directly and the URI
                        ' becomes the form caption.
                        Me.Text = ftpProps.FullUri.ToString
                        Listview.LoadFTPDir(ftpProps, Me.Listview.ShowSubFolders,
                                            mnuVirtual.Checked)
                    End If
                Else
                    ' No handler catches this here; Finally still clears the flag and the
                    ' exception leaves the click handler.
                    Throw New ApplicationException("Invalid Folder")
                End If
                LastFolder = ""
                If Not String.IsNullOrEmpty(Folders(iFolder).selImagePath) Then
                    Listview.SelImagePath = [Folders](iFolder).selImagePath
                End If
            Finally
                _blnDontAddFolder = False
            End Try
        End If

        ' Back is disabled at the first entry, and Forward is enabled only while newer entries
        ' exist.
        If iFolder <= 0 Then BackToolStripButton.Enabled = False
        If iFolder < Folders.Count - 1 Then
            ForwardToolStripButton.Enabled = True
        Else
            ForwardToolStripButton.Enabled = False
        End If
    End Sub

    Private Sub ForwardToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ForwardToolStripButton.Click
        ' Mirrors Back in the other direction and does nothing at the newest entry.
        If iFolder < Folders.Count - 1 Then
            Try
                _blnDontAddFolder = True
                iFolder += 1
                ' Having stepped forward past index 0, an older entry exists, so Back is enabled.
                If iFolder > 0 Then BackToolStripButton.Enabled = True

                Dim sValue As String = Folders(iFolder).Path
                Dim ftpProps As clsFTPWebDav.FTPProps
                ftpProps = Folders.Item(iFolder).ftpProps
                Dim treenode As TreeNode
                Dim treeNodes As TreeNode()
                If Not String.IsNullOrEmpty(sValue) Then
                    If sValue.IndexOf("#PCat#") = -1 Then
                        treeNodes = Me.clsTV.Nodes.Find(sValue, True)
                        If treeNodes.GetUpperBound(0) <> -1 Then
                            treenode = treeNodes(0)
                            clsTV.Select()
                            clsTV.SelectedNode = treenode
                            DoEvents(0)
                        End If
                    Else
                        treeNodes = Me.clsTVData.Nodes.Find("Node" & sValue.Substring(6), True)
                        If treeNodes.GetUpperBound(0) <> -1 Then
                            treenode = treeNodes(0)
                            clsTVData.Select()
                            clsTVData.SelectedNode = treenode
                            DoEvents(0)
                        End If
                    End If
                ElseIf Not ftpProps Is Nothing Then
                    treeNodes = Me.clsTV.Nodes.Find(RemoveLastSlash(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString), True)
                    If treeNodes.GetUpperBound(0) <> -1 Then
                        treenode = treeNodes(0)
                        clsTV.Select()
                        clsTV.SelectedNode = treenode
                    Else
                        Me.Text = ftpProps.FullUri.ToString
                        Listview.LoadFTPDir(ftpProps, Me.Listview.ShowSubFolders,
                                            mnuVirtual.Checked)
                    End If
                Else
                    Throw New ApplicationException("Invalid Folder")
                End If
                If Not String.IsNullOrEmpty(Folders(iFolder).selImagePath) Then
                    Listview.SelImagePath = [Folders](iFolder).selImagePath
                End If
            Finally
                _blnDontAddFolder = False
            End Try
        End If
        ' Unlike in Back, LastFolder is cleared even when no step was taken.
        LastFolder = ""
        ' Forward is only ever disabled here, once iFolder reaches the newest entry.
        If iFolder >= Folders.Count - 1 Then
            ForwardToolStripButton.Enabled = False
        End If
    End Sub

    Private Sub CutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CutToolStripMenuItem.Click
        Dim scCut As New System.Collections.Specialized.StringCollection
        Dim scCopy As New System.Collections.Specialized.StringCollection
        ' _tvIsSelected chooses the source: list view items, unless the tree holds the selection.
        If Not _tvIsSelected Then
            ' In virtual mode the selection is read from Listview.ColSelected instead of
            ' SelectedItems.
            If Listview.VirtualMode Then
                For Each LVItem As ListViewItem In Listview.ColSelected
                    scCut.Add(LVItem.Name)
                Next
            Else
                For Each LVItem As ListViewItem In Listview.SelectedItems
                    scCut.Add(LVItem.Name)
                Next
            End If
            ' Nothing happens when no item is selected. A cut empties the copy list, so only the
            ' cut list holds names, and the list view receives the same collections.
            If scCut.Count > 0 Then
                copyFileList.Clear()
                cutFileList = scCut
                Listview.copyFileList = copyFileList
                Listview.cutFileList = cutFileList

                gStatus = "frmMain.CutToolStripMenuItem_Click SetFileDropList"
                Dim strings() As String = scCut(0).Split("@"c)
                Dim u As Uri = If(IO.Path.IsPathRooted(scCut(0)), New Uri(scCut(0)), New Uri(strings(strings.GetUpperBound(0))))
                If u.Scheme = Uri.UriSchemeFile Then
                    System.Windows.Forms.Clipboard.SetFileDropList(scCut)
                Else
                    For Each strFile As String In scCut
                        strings = strFile.Split("@"c)
                        scCopy.Add(strings(strings.GetUpperBound(0)))
                    Next
                    Clipboard.SetFileDropList(scCopy)
                End If
                ' When exactly one item is cut, the selected item's image from its Tag props, if
                ' it has one, is also put on the clipboard.
                If scCut.Count = 1 Then
                    If Not Listview.SelLVItem Is Nothing Then
                        Dim lvProps As LVItemProps
                        lvProps = Listview.SelLVItem.Tag
                        If Not lvProps.Img Is Nothing Then
                            System.Windows.Forms.Clipboard.SetImage(lvProps.Img)
                        End If
                    End If
                End If
                ' Both flags mark the pending operation as a move, for Paste and for the list
                ' view.
                _blnCut = True
                Listview.blnCut = True
                PasteToolStripMenuItem.Enabled = True
            End If
        ElseIf Not clsTV.SelectedNode Is Nothing Then
            ' A tree cut takes the selected node's name. The list view's copy and cut lists are
            ' not updated here.
            scCut.Add(clsTV.SelectedNode.Name)
            copyFileList.Clear()
            cutFileList = scCut
            gStatus = "frmMain.CutToolStripMenuItem_Click SetFileDropList TV"
            System.Windows.Forms.Clipboard.SetFileDropList(scCut)
            _blnCut = True
            PasteToolStripMenuItem.Enabled = True
        End If
    End Sub
    Private Sub PasteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteToolStripMenuItem.Click
        ' gStatus names the step in progress before each stage of the paste.
        gStatus = "frmMain.PasteToolStripMenuItem_Click Start"
        Try
            Me.Cursor = Cursors.WaitCursor
            ' Formats are tried in this order: file list, image, FTP properties, FTP list items.
            ' Only the first one present is pasted.
            If Clipboard.ContainsFileDropList() Then
                gStatus = "frmMain.PasteToolStripMenuItem_Click GetFileDropList"
                Dim sc As System.Collections.Specialized.StringCollection = Clipboard.GetFileDropList
                ' A pending cut stays a move only while the clipboard still holds exactly
                ' cutFileList. If the clipboard was replaced after Cut, the paste becomes a copy.
                If _blnCut Then _blnCut = StringCollectionEquals(sc, cutFileList)
                gStatus = "frmMain.PasteToolStripMenuItem_Click CopyOrMoveFiles"
                CopyOrMoveFiles(sc, _blnCut, Nothing, False, enumCopyMove.Copy)
                ' Both lists are emptied after any file paste. After a move the clipboard is
                ' cleared too, so the same list is not pasted again.
                cutFileList.Clear()
                copyFileList.Clear()
                If _blnCut Then Clipboard.Clear()
            ElseIf Clipboard.ContainsImage() Then
                gStatus = "frmMain.PasteToolStripMenuItem_Click GetImage"
                Dim pasteImage As Image = Clipboard.GetImage
                ' Images with zero width or height are ignored.
                If Not pasteImage Is Nothing AndAlso
                    pasteImage.Width > 0 AndAlso pasteImage.Height > 0 Then
                    gStatus = "frmMain.PasteToolStripMenuItem_Click InsertLVItem"
                    ' The path and selected item are captured before InsertLVItem, so the undo
                    ' entry records them as they were before the insert.
                    Dim path As String = Listview.SelImagePath
                    Dim SelLVItem As ListViewItem = Listview.SelLVItem
                    ' The new item's path comes from GetInsertPath, with PasteImage.jpg as the
                    ' proposed name.
                    Dim LVItem As ListViewItem = Listview.InsertLVItem(pasteImage, False,
                                                                       True, True, Nothing, Nothing,
                                                                       Listview.GetInsertPath("",
                                                                       "PasteImage.jpg", False, True), False)
                    AddToUndo(LVItem.Name, "",
                        GetLang("Create", "Erstellen",
                                "general"), enumActionType.Create, SelLVItem,
                        path, Nothing, False, Nothing, "")
                End If
            ElseIf Clipboard.GetDataObject().GetDataPresent(GetType(clsFTPWebDav.FTPProps)) Then
                ' The tree inserts the data object into Listview.path, and moves it when the list
                ' view's cut flag is set.
                clsTV.InsertDataObject(Clipboard.GetDataObject(),
                    If(Listview.blnCut, enumCopyMove.Move, enumCopyMove.Copy),
                    Listview.path)
            ElseIf Clipboard.GetDataObject().GetDataPresent(GetType(clsColFTPLVItems)) Then
                Dim colFTPListviewFilesSub As clsColFTPLVItems = TryCast(Clipboard.GetDataObject().GetData(GetType(clsColFTPLVItems)), clsColFTPLVItems)
                ' The clipboard holds only the items' names (Mono can't serialize the items), so
                ' the list view's own copied FTP items are used instead.
                If colFTPListviewFilesSub Is Nothing Then
                    gStatus = "frmMain.PasteToolStripMenuItem_Click Clipboard empty!"
                    colFTPListviewFilesSub = Listview.colCopyFTP
                End If
                For Each ftpLVItem As FTPLVItem In colFTPListviewFilesSub
                    ' An empty File marks a directory, which goes to DownloadDirectory below.
                    ' Files go through Download.
                    If ftpLVItem.FTPProps.File <> "" Then
                        Try
                            ' A download that returns False failed too, and goes to the same fallback.
                            If Not Download(IO.Path.Combine(Listview.path,
                                                ftpLVItem.FTPProps.GetFile),
                                                ftpLVItem.FTPProps) Then Throw New WebException("Download failed!")
                            AddToUndo(IO.Path.Combine(Listview.path, ftpLVItem.FTPProps.GetFile()),
                                    "",
                                    GetLang("Create", "Erstellen",
                                            "general"), enumActionType.Copy, Listview.SelLVItem,
                                Listview.SelImagePath, Nothing, False, Nothing, "")
                        Catch webEx As WebException
                            ' If the download fails, the cached picture is inserted instead when
                            ' the item has one. Otherwise, or when this fallback fails, the error
                            ' is shown and the loop goes on with the next item, which keeps the
                            ' remote item.
                            Try
                                Dim lvprops As LVItemProps = ftpLVItem.Tag
                                If Not lvprops.Img Is Nothing Then
                                    Try
                                        ' The undo entry is added before the insert. If the insert
                                        ' throws, the last entry, the one just added, is removed
                                        ' and the error is rethrown to the Catch below, which
                                        ' shows it.
                                        AddToUndo(
                                            IO.Path.Combine(Listview.path, ftpLVItem.FTPProps.File), "",
                                                                                    GetLang("Create", "Erstellen",
                                                                                            "general"), enumActionType.Create, Listview.SelLVItem,
                                                                                Listview.SelImagePath, Nothing, False, Nothing, "")
                                        Listview.InsertLVItem(lvprops.Img, False, True, True, Nothing, Nothing,
                                                              IO.Path.Combine(Listview.path,
                                                                              ftpLVItem.FTPProps.GetFile()),
                                                              False).EnsureVisible()
                                    Catch ex As Exception
                                        Undo.RemoveAt(Undo.Count - 1)
                                        Throw ex
                                    End Try
                                Else
                                    MsgBox(webEx.Message)
                                    Continue For
                                End If
                            Catch ex As Exception
                                MsgBox(ex.Message)
                                Continue For
                            End Try
                        End Try
                    Else
                        ' Directory downloads have no fallback. An exception here leaves the loop
                        ' and is passed to HandleError.
                        DownloadDirectory(Listview.path, ftpLVItem.FTPProps, True)
                        AddToUndo(IO.Path.Combine(Listview.path, ftpLVItem.FTPProps.GetFile()), "",
                                    GetLang("Create", "Erstellen",
                                            "general"), enumActionType.Copy, Listview.SelLVItem,
                                Listview.SelImagePath, Nothing, False, Nothing, "")
                    End If
                    ' When the collection's blnCut is set, each item that got this far is deleted
                    ' from the server, turning the paste into a move.
                    If colFTPListviewFilesSub.blnCut Then Listview.DeleteFTPLVItem(ftpLVItem, Nothing)
                Next
                ' After the loop the list view is refreshed and Paste is disabled.
                Listview.OnScrollFinished(False)
                PasteToolStripMenuItem.Enabled = False
            End If
        Catch ex As Exception
            ' Any error not handled above ends the paste and goes to HandleError. Finally restores
            ' the cursor in every case.
            HandleError(ex, "frmMain.PasteToolStripMenuItem_Click")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub
End Class
