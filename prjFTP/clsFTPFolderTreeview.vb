' Extends a folder tree view with a branch of FTP and WebDav servers whose nodes carry FTPProps in
' their Tag; nodes without FTPProps fall through to the base class handlers. LoadTree reads the
' saved servers from the PhotoPrinter settings, adds one node per server under an FTP root, and
' lists each server one level deep. Expanding a node later lists its folders through InitSubDir
' and InitFTPSubDir and probes each child for subfolders. Selecting a node raises
' FTPFolderSelected for the paired clsPictureFTPListview, which also does the actual copy, move,
' upload and delete work for drag and drop, cut, copy and paste. Node keys follow the pattern
' user@uri throughout, and server settings are stored under keys built from user and host, with
' passwords passed through EncryptString.
Imports LibBrabeTro.clsFTPWebDav
Imports System.Security.Cryptography
Imports LibBrabeTro
Imports System.Text
Imports System.IO
Imports System.Net

Public Class clsFTPFolderTreeview
    Private Const ClassName As String = "clsFTPFolderTreeview"

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
#End Region

    Dim _tvFTP As TreeNode
    ''' <summary>
    ''' Node last passed to BeforeExpand. ClsFolderTreeview_NodeMouseClick compares against it so a
    ''' click that just expanded the FTP root does not also open the logon dialog, then clears it.
    ''' </summary>
    Dim _lastExpandedNode As TreeNode
    ''' <summary>
    ''' Set by Cut and cleared by Copy or after a folder paste; decides whether cmnuPaste_Click
    ''' moves or copies _CopiedFTPProps.
    ''' </summary>
    Dim _blnCut As Boolean
    ''' <summary>
    ''' Props of the node last cut or copied. Paste and InsertDataObject use them when the
    ''' clipboard's FTPProps format holds only the node name.
    ''' </summary>
    Dim _CopiedFTPProps As FTPProps
    ''' <summary>
    ''' List view that receives this tree as its tvFTP and performs the server operations started
    ''' here.
    ''' </summary>
    Dim _lvFTP As clsPictureFTPListview
    ''' <summary>
    ''' While True, clsTVBeforeExpand returns at once, so LoadTree can make the selected node
    ''' visible without listing every ancestor folder on the server.
    ''' </summary>
    Private _blnDontInitSubDir As Boolean

    ''' <summary>
    ''' Event to report, that a FTPFolder has been selected
    ''' </summary>
    ''' <param name="Sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event FTPFolderSelected(Sender As Object, e As FTPFolderSelectedEventArgs)
    ''' <summary>
    ''' Raised from clsTVDragDrop for each local file that was uploaded by a move and whose deletion
    ''' the user confirmed; the listeners do the actual delete.
    ''' </summary>
    Public Event DeleteDirOrFile(Sender As Object, e As DeleteDirOrFileEventArgs)
    Public ReadOnly Property CopiedFTPProps As FTPProps
        Get
            Return _CopiedFTPProps
        End Get
    End Property

    Public Property blnCut As Boolean
        Get
            Return _blnCut
        End Get
        Set(value As Boolean)
            _blnCut = value
        End Set
    End Property
    ''' <summary>
    ''' While set, the list view skips pasting a copied folder.
    ''' </summary>
    Public Property blnInterrupt As Boolean

    ''' <summary>
    ''' ListView1 where subsequent items like copy etc should be copied to
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property lvFTP As clsPictureFTPListview
        Get
            Return _lvFTP
        End Get

        Set(value As clsPictureFTPListview)
            _lvFTP = value
            ' Links the list view back to this tree so each side can reach the other; assigning
            ' Nothing clears only this side.
            If Not _lvFTP Is Nothing Then
                _lvFTP.tvFTP = Me
            End If
        End Set
    End Property
    ''' <summary>
    ''' Raise event about folder having been selected
    ''' </summary>
    ''' <param name="Sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub RaiseFTPFolderSelected(ByVal Sender As Object, ByVal e As FTPFolderSelectedEventArgs)
        Dim tn As TreeNode
        Try
            ' Looks the folder up by its user@uri key anywhere below the FTP root. Selecting the
            ' found node runs ClsFolderTreeview_BeforeSelect, which raises FTPFolderSelected
            ' itself unless the node is already _SelNode.
            tn = _tvFTP.Nodes.Find(e.ftpProps.Credentials.UserName & "@" & e.ftpProps.FullUri.ToString, True)(0)
            tn.EnsureVisible()
            Me.SelectedNode = tn
        Catch
            ' Find returns an empty array when no node has the key, so indexing it throws and the
            ' event is raised directly for folders that have no node in the tree yet.
            RaiseEvent FTPFolderSelected(Sender, e)
        End Try
    End Sub

    ''' <summary>
    ''' For FTP nodes, lists the expanding node's folders, then probes each still-empty,
    ''' uninitialized child with FirstOnly. The probe stops the listing early, but any subfolder it
    ''' adds gives the child an expand glyph. BeginUpdate and EndUpdate keep the tree from redrawing
    ''' meanwhile.
    ''' </summary>
    Protected Overrides Sub clsTVBeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        gStatus = "clsFolderTreeview.clsTVBeroreExpandOverride Start"
        Dim ftp As FTPProps
        Dim tn As TreeNode

        ' Set only by LoadTree around EnsureVisible, so expanding the ancestors of the remembered
        ' node causes no server listings.
        If _blnDontInitSubDir = True Then Exit Sub

        ftp = TryCast(e.Node.Tag, FTPProps)
        If Not ftp Is Nothing Then
            Try
                Me.BeginUpdate()
                InitSubDir(e.Node, GetRootNode(e.Node))
                For Each tn In e.Node.Nodes
                    ' Children that already have nodes were listed or probed before and are left
                    ' alone.
                    If tn.Nodes.Count = 0 Then
                        'check if folder has subfolders
                        gStatus = "clsFolderTreeview.clsTVBeroreExpandOverride getting SubDirs for node " & tn.Name
                        ftp = TryCast(tn.Tag, FTPProps)

                        If Not ftp Is Nothing Then
                            If Not ftp.isInitialized Then
                                InitFTPSubDir(tn, GetRootNode(tn), , , True)
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                LibBrabeTro.clsErrorHandling.HandleError(ex, "clsFolderTreeview.clsTVBeforeExpand")
            Finally
                Me.EndUpdate()
            End Try
        Else
            ' Local folders keep the base expand behaviour.
            MyBase.clsTVBeforeExpand(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Allow only FTP containers to be renamed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Overrides Sub ClsFolderTreeview_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
        If e.Node Is Nothing Then Exit Sub
        ' Only nodes holding FTPProps are renamed on the server; other nodes get the base rename
        ' handling.
        If TypeOf (e.Node.Tag) Is clsFTPWebDav.FTPProps Then
            Dim ftp As LibBrabeTro.clsFTPWebDav.FTPProps
            ftp = CType(e.Node.Tag, FTPProps)
            Dim n As String = e.Node.Name
            If Not String.IsNullOrEmpty(e.Label) Then
                ' Renames when the label differs from the current file name, or when the node key
                ' ends in a slash, which marks a folder. An unchanged label on any other node only
                ' cancels the edit.
                If ftp.GetFile <> e.Label OrElse n.LastIndexOf("/"c) = n.Length - 1 Then
                    Try
                        ' OtherFTP describes the new location: its server URI is set to the parent
                        ' directory and its folder to the new label, while ftp still names the old
                        ' location for the server call.
                        Dim OtherFTP As FTPProps = ftp.Clone
                        OtherFTP.ServerUri = New Uri(ftp.GetDirectory)
                        OtherFTP.Folder = e.Label
                        LibBrabeTro.clsFTPWebDav.RenameFile(ftp, e.Label)
                        e.Node.Tag = OtherFTP
                        e.Node.Name = OtherFTP.Credentials.UserName & "@" & OtherFTP.FullUri.ToString
                        ' The undo entry gets a clone taken before ftp.Folder changes on the next
                        ' line, so undo holds the old location and OtherFTP the new one.
                        ClsGlobal.AddToUndo(ftp.Clone, OtherFTP, GetLang("Rename", "Umbenennen", Me), clsUndo.EnumActionType.Rename, Nothing, "", Nothing, False, Nothing, "")
                        ftp.Folder = e.Label
                        ' Redo entries recorded under the old node key n are dropped once the
                        ' rename has been done.
                        ClsGlobal.RemoveFromRedo(n)
                    Catch ex As Exception
                        ' Any failure in the server rename or the following steps cancels the
                        ' edit, so the node shows its old label again, and the error text is
                        ' shown.
                        e.CancelEdit = True
                        MsgBox(ex.Message)
                    End Try
                Else
                    e.CancelEdit = True
                End If
            Else
                ' e.Label is Nothing when editing ended without a change, and an empty label is
                ' never sent to the server.
                e.CancelEdit = True
            End If
        Else
            MyBase.ClsFolderTreeview_AfterLabelEdit(sender, e)
        End If
    End Sub
    Protected Overrides Sub clsTVDragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)

        ' Dragged FTP items are offered both copy and move before the base handler runs; the
        ' actual choice is made after the drop through cmnuCopyMove in clsTVDragDrop.
        If e.Data.GetDataPresent(GetType(FTPProps)) Then
            e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
        End If
        MyBase.clsTVDragOver(sender, e)
    End Sub

    ''' <summary>
    ''' Handles three kinds of drop, each only when the target or the data is FTP. Local or remote
    ''' file paths dropped on an FTP folder are copied, moved or uploaded. FTP items dropped on a
    ''' local folder are downloaded through InsertDataObject. FTP items dropped on an FTP folder are
    ''' copied or moved on the servers. A bitmap dropped on an FTP folder is uploaded when nothing
    ''' else was done, and every other drop goes to the base handler.
    ''' </summary>
    Protected Overrides Sub clsTVDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim sfn As String
        Dim files() As String
        Dim ftp As FTPProps
        Dim StartTime As Double
        Dim b As Boolean 'record, if item has been added
        Dim destPath As String
        Dim undo As clsUndo
        Dim tn As System.Windows.Forms.TreeNode
        Dim dlg As dlgYesNoAlways
        Dim yna As dlgYesNoAlways.enumYesNoAlways
        gStatus = "clsFTPFolderTreeview.clsTVDragDrop Start"

        Try
            ' e.X and e.Y are screen coordinates, so they are converted before the hit test; a
            ' drop on empty space gives no node and so no target props.
            tn = Me.HitTest(PointToClient(New Point(e.X, e.Y))).Node
            ftp = If(tn Is Nothing, Nothing, TryCast(tn.Tag, FTPProps))
            ' Only drops with neither an FTP target nor FTP data go to the base class, for example
            ' local files dropped on a local folder.
            If ftp Is Nothing AndAlso Not e.Data.GetDataPresent(GetType(FTPProps)) Then
                MyBase.clsTVDragDrop(sender, e)
            Else
                ' StartTime bounds each of the menu waits below to 10 seconds after the drop.
                StartTime = DateAndTime.Timer
                b = False
                ' Resets the scroll direction and stops the tree's scroll timer, so no scrolling
                ' continues after the drop.
                m_iScrollDir = 0
                TimerTVScroll.Enabled = False
                If Not tn Is Nothing Then
                    gStatus = "clsFTPFolderTreeview.clsTVDragDrop GetDataPresent"
                    If e.Data.GetDataPresent(DataFormats.FileDrop, True) AndAlso Not ftp Is Nothing Then
                        files = CType(e.Data.GetData(DataFormats.FileDrop, True), String())
                        If files.Length > 0 Then
                            destPath = tn.Name
                            'is the destination on an FTP, then a upload has to be done
                            CopyMove = ClsGlobal.enumCopyMove.undefined
                            ' The loop below pumps messages with DoEvents until CopyMove leaves
                            ' undefined, the program shuts down, or 10 seconds pass. On a timeout
                            ' CopyMove stays undefined and Case Else rejects the drop.
                            cmnuCopyMove.Show(Me, PointToClient(New Point(e.X, e.Y)))

                            Do While CopyMove = ClsGlobal.enumCopyMove.undefined
                                DoEvents(0)
                                If gShutdown Then Exit Sub
                                If DateAndTime.Timer - StartTime > 10 Then Exit Do 'wait max 10 seconds for an answer about copy or move
                            Loop
                            Select Case CopyMove
                                Case ClsGlobal.enumCopyMove.Copy
                                    gStatusProgressbar.Value = 0
                                    ' Each dropped string is first tried as a key of the list
                                    ' view, so items dragged from the list view are copied server
                                    ' to server. File URIs are uploaded from disk. Ftp, http and
                                    ' https URIs are loaded into a clone of the list view's props
                                    ' and copied from there.
                                    For Each sfn In files
                                        gStatusProgressbar.Visible = True
                                        ' The progress maximum is the number of dropped files, and
                                        ' the value counts one step per file.
                                        gStatusProgressbar.Maximum = files.Length
                                        gStatusProgressbar.Value += 1
                                        ' A local path such as C:\pics\a.jpg parses as a file URI.
                                        ' A string that is not an absolute URI makes the
                                        ' constructor throw, which ends the whole drop in the
                                        ' outer Catch.
                                        Dim dropUri As New Uri(sfn)
                                        Dim lvItem As clsPictureFTPListview.FTPLVItem
                                        If lvFTP.VirtualMode Then
                                            lvItem = TryCast(lvFTP.myCache(sfn), clsPictureFTPListview.FTPLVItem)
                                        Else
                                            lvItem = TryCast(lvFTP.Items.Item(sfn), clsPictureFTPListview.FTPLVItem)
                                        End If
                                        If Not lvItem Is Nothing Then
                                            ' Each file gets its own clone of the target props for
                                            ' the copy call.
                                            Dim NewFtp As FTPProps = ftp.Clone
                                            lvFTP.Copy(lvItem.FTPProps, NewFtp, True, Nothing, False, False)
                                        ElseIf dropUri.Scheme = Uri.UriSchemeFile Then
                                            ' The wait cursor covers the upload, and the Finally
                                            ' block below resets the cursor even if the upload
                                            ' throws.
                                            Cursor = Cursors.WaitCursor
                                            lvFTP.UploadFile(sfn, ftp.ServerUri, ftp.Folder, ftp.Credentials, ftp.Passive, True, False)
                                            Cursor = Cursors.Default
                                        ElseIf dropUri.Scheme = Uri.UriSchemeFtp OrElse dropUri.Scheme = Uri.UriSchemeHttp OrElse dropUri.Scheme = Uri.UriSchemeHttps Then
                                            Dim f As FTPProps = _lvFTP.FTPProps.Clone
                                            f.LoadUri(dropUri)

                                            lvFTP.Copy(f, ftp.Clone, True, Nothing, False, False)
                                        End If
                                        b = True
                                    Next
                                    ClsGlobal.gStatusProgressbar.Visible = False
                                Case ClsGlobal.enumCopyMove.Move
                                    'needed for the Undo function
                                    If files.Length > 1 Then
                                        ' Only a move of more than one file creates a parent undo
                                        ' entry here; it goes along with every DeleteDirOrFile
                                        ' event, and a single-file move passes Nothing.
                                        undo = ClsGlobal.AddToUndo("", "", ClsGlobal.GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.Delete, lvFTP.SelLVItem, lvFTP.SelImagePath, Nothing, True, Nothing, "")
                                    Else
                                        undo = Nothing
                                    End If
                                    For Each sfn In files
                                        Dim dropUri As New Uri(sfn)
                                        Dim lvItem As clsPictureFTPListview.FTPLVItem
                                        If lvFTP.VirtualMode Then
                                            lvItem = TryCast(lvFTP.myCache(sfn), clsPictureFTPListview.FTPLVItem)
                                        Else
                                            lvItem = TryCast(lvFTP.Items.Item(sfn), clsPictureFTPListview.FTPLVItem)
                                        End If
                                        If Not lvItem Is Nothing Then
                                            Dim newftp As FTPProps = ftp.Clone
                                            lvFTP.Move(lvItem.FTPProps, newftp, True, Nothing, False, False)
                                        ElseIf dropUri.Scheme = Uri.UriSchemeFile Then
                                            ' A local file is moved by uploading it and then
                                            ' asking whether to delete the original; the delete
                                            ' itself is left to the DeleteDirOrFile listeners.
                                            lvFTP.UploadFile(sfn, ftp.ServerUri, ftp.Folder, ftp.Credentials, ftp.Passive, True, False)
                                            ' An always-yes or always-no answer stays in yna for
                                            ' the remaining files, so the dialog is no longer
                                            ' shown once one of them was chosen.
                                            If yna <> dlgYesNoAlways.enumYesNoAlways.alwaysyes AndAlso
                                                yna <> dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                                                dlg = New dlgYesNoAlways
                                                Try
                                                    yna = dlg.Alert(String.Format(GetLang("ReallyDelete", "Möchten Sie wirklich die Datei {0} löschen?", Me), sfn))
                                                Finally
                                                    dlg.Dispose()
                                                End Try
                                            End If
                                            If yna = dlgYesNoAlways.enumYesNoAlways.alwaysyes OrElse yna = dlgYesNoAlways.enumYesNoAlways.yes Then
                                                Try
                                                    ' An exception from a listener is shown, and the
                                                    ' loop goes on with the next file.
                                                    RaiseEvent DeleteDirOrFile(sender, New DeleteDirOrFileEventArgs(sfn, undo))
                                                Catch ex As Exception
                                                    MsgBox(ex.Message)
                                                End Try
                                            End If
                                        ElseIf dropUri.Scheme = Uri.UriSchemeFtp OrElse dropUri.Scheme = Uri.UriSchemeHttp OrElse dropUri.Scheme = Uri.UriSchemeHttps Then
                                            Dim f As FTPProps = _lvFTP.FTPProps.Clone
                                            f.LoadUri(dropUri)
                                            lvFTP.Move(f, ftp.Clone, True, Nothing, False, False)
                                        End If
                                    Next

                                Case Else
                                    ' A timed-out menu leaves CopyMove undefined, and the drop is
                                    ' rejected.
                                    e.Effect = DragDropEffects.None
                            End Select
                        End If
                    ElseIf e.Data.GetDataPresent(GetType(FTPProps)) Then
                        ' FTP items dropped on a local folder use the node name as the local
                        ' destination path. If the menu timed out, InsertDataObject gets CopyMove
                        ' undefined and does nothing, although b is still set.
                        If ftp Is Nothing Then
                            destPath = tn.Name
                            CopyMove = ClsGlobal.enumCopyMove.undefined
                            cmnuCopyMove.Show(Me, PointToClient(New Point(e.X, e.Y)))

                            Do While CopyMove = ClsGlobal.enumCopyMove.undefined
                                DoEvents(0)
                                If gShutdown Then Exit Sub
                                If DateAndTime.Timer - StartTime > 10 Then Exit Do 'wait max 10 seconds for an answer about copy or move
                            Loop

                            InsertDataObject(e.Data, CopyMove, destPath)
                            b = True
                        Else
                            Dim ftps As List(Of FTPProps)
                            ' Data under the FTPProps format is read as a List(Of FTPProps), the
                            ' form that clsTVItemDrag creates.
                            ftps = CType(e.Data.GetData(GetType(FTPProps)), List(Of FTPProps))

                            CopyMove = ClsGlobal.enumCopyMove.undefined
                            cmnuCopyMove.Show(Me, PointToClient(New Point(e.X, e.Y)))
                            Do While CopyMove = ClsGlobal.enumCopyMove.undefined
                                DoEvents(0)
                                If gShutdown Then Exit Sub
                                If DateAndTime.Timer - StartTime > 10 Then Exit Do 'wait max 10 seconds for an answer about copy or move
                            Loop

                            ' Starting at Cancel makes the first move ask for confirmation.
                            yna = dlgYesNoAlways.enumYesNoAlways.Cancel

                            Select Case CopyMove
                                Case ClsGlobal.enumCopyMove.Copy, ClsGlobal.enumCopyMove.Move
                                    ' A move asks before each item until an always answer is
                                    ' given, and items answered no are skipped. A copy uses Copy
                                    ' for entries with a file name and CopyDir for folders.
                                    For Each subFtp As FTPProps In ftps
                                        If CopyMove = ClsGlobal.enumCopyMove.Move Then
                                            If yna <> dlgYesNoAlways.enumYesNoAlways.alwaysyes AndAlso yna <> dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                                                dlg = New dlgYesNoAlways
                                                Try
                                                    If subFtp.File <> "" Then
                                                        yna = dlg.Alert(String.Format(GetLang("ReallyDelete", "Möchten Sie wirklich die Datei {0} löschen?", Me), subFtp.FullUri.ToString))
                                                    Else
                                                        yna = dlg.Alert(String.Format(GetLang("ReallyDeleteFolder", "Möchten Sie wirklich den Ordner {0} löschen?", Me), subFtp.FullUri.ToString))
                                                    End If
                                                Finally
                                                    dlg.Dispose()
                                                End Try
                                            End If
                                            If yna = dlgYesNoAlways.enumYesNoAlways.alwaysyes OrElse yna = dlgYesNoAlways.enumYesNoAlways.yes Then

                                                lvFTP.Move(subFtp, ftp, True, Nothing, False, False)
                                            End If
                                        Else
                                            If subFtp.File <> "" Then
                                                lvFTP.Copy(subFtp, ftp, True, Nothing, False, False)
                                            Else
                                                lvFTP.CopyDir(subFtp, ftp, True, Nothing, False, False)
                                            End If

                                        End If
                                        b = True
                                    Next
                            End Select
                        End If
                    End If
                    ' A drop that carries both FTP items and a file list onto a local folder also
                    ' gets the base handling for the file list after the download.
                    If e.Data.GetDataPresent(DataFormats.FileDrop) AndAlso ftp Is Nothing Then
                        MyBase.clsTVDragDrop(sender, e)
                    End If
                    ' A bitmap in the drag data is uploaded to the FTP folder only when no other
                    ' branch has handled the drop.
                    If Not b AndAlso Not ftp Is Nothing Then
                        If e.Data.GetDataPresent(DataFormats.Bitmap) Then
                            Dim dragImage As Image
                            dragImage = CType(e.Data.GetData(DataFormats.Bitmap, True), Image)
                            If Not dragImage Is Nothing AndAlso dragImage.Width > 0 AndAlso dragImage.Height > 0 Then
                                destPath = tn.Name
                                'is the destination on an FTP, then a upload has to be done
                                CopyMove = ClsGlobal.enumCopyMove.undefined
                                cmnuCopyMove.Show(Me, PointToClient(New Point(e.X, e.Y)))

                                Do While CopyMove = ClsGlobal.enumCopyMove.undefined
                                    DoEvents(0)
                                    If gShutdown Then Exit Sub
                                    If DateAndTime.Timer - StartTime > 10 Then Exit Do 'wait max 10 seconds for an answer about copy or move
                                Loop
                                Dim ftpCopy As FTPProps = ftp.Clone
                                Select Case CopyMove
                                    Case ClsGlobal.enumCopyMove.Copy
                                        ' The new file name comes from GetInsertPathFTP with
                                        ' NewDragedImage.jpg passed in. Copy and move upload the
                                        ' same way and differ only in the effect reported back to
                                        ' the drag source.
                                        ftpCopy.File = lvFTP.GetInsertPathFTP(ftp, "NewDragedImage.jpg", True, True)
                                        clsFTPWebDav.UploadImage(dragImage, ftpCopy)
                                        lvFTP.InsertLVItem(ftpCopy, False, True, False, Nothing, Nothing, False, False)
                                        e.Effect = DragDropEffects.Copy
                                    Case ClsGlobal.enumCopyMove.Move
                                        ftpCopy.File = lvFTP.GetInsertPathFTP(ftp, "NewDragedImage.jpg", True, True)
                                        clsFTPWebDav.UploadImage(dragImage, ftpCopy)
                                        lvFTP.InsertLVItem(ftpCopy, False, True, False, Nothing, Nothing, False, False)
                                        e.Effect = DragDropEffects.Move
                                    Case Else
                                        e.Effect = DragDropEffects.None
                                End Select

                            End If
                        End If
                    End If
                End If

                ' Clears the drop-target highlight left from dragging over the tree.
                If Not _HighlightedNode Is Nothing Then
                    _HighlightedNode.BackColor = Color.White
                End If
            End If
        Catch ex As Exception
            ' Errors from any branch are handled here, and the Finally block resets the cursor
            ' that an upload may have left as a wait cursor.
            LibBrabeTro.clsErrorHandling.HandleError(ex, "clsFTPFolderTreeview.clsTVDragDrop")
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' FTP nodes go to InitFTPSubDir, always with _tvFTP as the root and without the drive
    ''' argument; all other nodes get the base listing.
    ''' </summary>
    Protected Overrides Sub InitSubDir(ByRef n As System.Windows.Forms.TreeNode, ByRef rootNode As System.Windows.Forms.TreeNode, Optional ByVal drive As System.IO.DriveInfo = Nothing, Optional ByVal GetAll As Boolean = False, Optional ByVal InitDir As String = "", Optional ByVal FirstOnly As Boolean = False)
        If n Is Nothing Then Exit Sub
        If Not TypeOf (n.Tag) Is clsFTPWebDav.FTPProps Then
            MyBase.InitSubDir(n, rootNode, drive, GetAll, InitDir, FirstOnly)
        Else
            InitFTPSubDir(n, _tvFTP, GetAll, InitDir, FirstOnly)
        End If
    End Sub

    ''' <summary>
    ''' Create the subtree for FTP entries
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub LoadTree()
        gStatus = "clsFTPFolderTreeview.LoadTree Start"
        ' The caller's suppression flag is saved here and restored in Finally; while the tree is
        ' rebuilt the flag is on, so selections made during loading raise no events.
        Dim blnOldDontRaiseEvents As Boolean = _blnDontRaiseEvents
        Dim FtpServerAdress As String
        Dim td As Long = Now.Ticks
        Dim ts As New TimeSpan
        Dim strFTPServerEntry() As String
        Dim strUser As String
        Dim strServerName As String
        Dim Pwd As String
        Dim Passive As Boolean
        Dim blnReadOnly As Boolean
        Dim ftp As FTPProps
        Dim serverNode As TreeNode
        Dim ServerAdress As String
        Dim FtpAdress As String
        Try
            Me.BeginUpdate()

            _blnDontRaiseEvents = True
            MyBase.LoadTree()
            ' Set again after the base load, so the flag is on for the FTP part whatever the base
            ' load left it as.
            _blnDontRaiseEvents = True
            gblnDontSelectFocus = True
            FtpServerAdress = "ftp://"
            ' The FTP root is added under the desktop node that the base LoadTree created.
            _tvFTP = _tvDesktop.Nodes.Add("FTP", "FTPWebDav")
            _tvFTP.Tag = FtpServerAdress
            _tvFTP.Name = FtpServerAdress
            _tvFTP.ImageKey = "INTERNET"
            _tvFTP.SelectedImageKey = "INTERNET"

            ' Each name under the FTPServer section maps to a server's own settings section, which
            ' holds Address, UserName, the encrypted Password, Passive and ReadOnly.
            strFTPServerEntry = EnumSetting("PhotoPrinter", "FTPServer")
            gStatus = "clsFTPFolderTreeview.LoadTreeEnumerating Servers"
            If Not strFTPServerEntry Is Nothing Then
                For Each strNodeName As String In strFTPServerEntry
                    strServerName = strNodeName
                    Try
                        strServerName = ClsGlobal.GetSetting("PhotoPrinter", "FTPServer", strServerName, "", "")
                        ServerAdress = ClsGlobal.GetSetting("PhotoPrinter", strServerName, "Address", "", "")
                        strUser = ClsGlobal.GetSetting("PhotoPrinter", strServerName, "UserName", "", "")
                        ' DecryptString returns an empty string when no password is stored.
                        Pwd = DecryptString(ClsGlobal.GetSetting("PhotoPrinter", strServerName, "Password", "", ""))
                        ' The flags are stored with CStr, so CBool reads back True or False.
                        Passive = CBool(ClsGlobal.GetSetting("PhotoPrinter", strServerName, "Passive", CStr(False), ""))
                        blnReadOnly = CBool(ClsGlobal.GetSetting("PhotoPrinter", strServerName, "ReadOnly", CStr(False), ""))
                        If Not String.IsNullOrEmpty(ServerAdress) Then
                            ' The trailing slash is removed so the node key has the same form on
                            ' every load.
                            ServerAdress = clsFTPWebDav.RemoveLastSlash(ServerAdress)
                            ' The key and text are user@address. The address may carry a _number
                            ' suffix, so two saved entries for the same user and host get
                            ' different keys.
                            serverNode = _tvFTP.Nodes.Add(strUser & "@" & ServerAdress, strUser & "@" & ServerAdress)
                            If ServerAdress.IndexOf("_number") <> -1 Then
                                FtpAdress = ServerAdress.Substring(0, ServerAdress.IndexOf("_number") - 1)
                            ElseIf ServerAdress.IndexOf(strUser & "_") <> -1 Then
                                FtpAdress = ServerAdress.Replace(strUser & "_", "")
                            Else
                                FtpAdress = ServerAdress
                            End If
                            ' The props get the cleaned address with empty file and folder, while
                            ' the node key keeps the full saved address.
                            ftp = New FTPProps(New Uri(FtpAdress), "", "", New NetworkCredential(strUser, Pwd), Passive, blnReadOnly, Nothing)

                            serverNode.Tag = ftp
                            serverNode.Name = strUser & "@" & ServerAdress

                            serverNode.ImageKey = "INTERNET"
                            serverNode.SelectedImageKey = "INTERNET"
                            ' A server whose address equals _InitialDir becomes the node to select
                            ' after loading.
                            If String.Equals(ServerAdress, _InitialDir) Then
                                _SelNode = serverNode
                            End If
                            Try
                                ' KeepAlive is on while the first level is listed with FirstOnly.
                                ' The Finally block turns it off and then makes one more
                                ' ListDirectory call on the server.
                                clsFTPWebDav.KeepAlive = True

                                InitSubDir(serverNode, _tvFTP, , , , True)
                            Catch ex As Exception
                                ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                                ' After a failed listing the user may deactivate the server:
                                ' clearing the Tag makes every FTP check treat the node as a plain
                                ' node, and the saved settings are untouched.
                                If MessageBox.Show(ex.Message & vbNewLine & String.Format(ClsGlobal.GetLang("DeaktivateFTP", "Möchten Sie den FTP-Server {0} deaktivieren?", "general"), serverNode.Text), "Deactivate", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.Yes Then
                                    'This FTP will be deaktivated
                                    serverNode.Tag = Nothing
                                End If
                            Finally
                                clsFTPWebDav.KeepAlive = False
                                clsFTPWebDav.ListDirectory(ftp)
                            End Try
                        End If 'serveradress<>""
                    Catch ex As Exception
                        ' A failure while reading one server's settings or building its URI is
                        ' logged and shown, and the loop continues with the next server.
                        ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                        MessageBox.Show(ex.Message, "Loading FTP/WebDav " & strServerName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Next
                ts = New TimeSpan(Now.Ticks - td)
                td = Now.Ticks

            End If
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
        Finally
            Me.EndUpdate()
            ' Restores the caller's flag, so the selection code below sees the caller's value
            ' rather than the forced one.
            _blnDontRaiseEvents = blnOldDontRaiseEvents
            gblnDontSelectFocus = False
            Cursor = Cursors.Default
        End Try
        ' The selection is applied after EndUpdate. When the caller suppresses events, expanding
        ' ancestors in EnsureVisible lists nothing and no FTPFolderSelected is raised.
        If Not _SelNode Is Nothing Then
            If TypeOf _SelNode.Tag Is FTPProps Then
                gStatus = "clsFTPFolderTreeview.LoadTree SelNode selected: " & _SelNode.Name
                Try
                    If _blnDontRaiseEvents Then
                        _blnDontInitSubDir = True
                    End If
                    _SelNode.EnsureVisible()
                Finally
                    _blnDontInitSubDir = False
                End Try
                Me.SelectedNode = _SelNode
                If Not _blnDontRaiseEvents Then RaiseEvent FTPFolderSelected(_SelNode, New FTPFolderSelectedEventArgs(CType(_SelNode.Tag, FTPProps)))
            End If
        Else
            gStatus = "clsFTPFolderTreeview.LoadTree Selnode is nothing!"
            ' With no remembered node, the desktop node is selected.
            Me.SelectedNode = _tvDesktop
        End If
    End Sub

    ''' <summary>
    ''' Add a new FTP Server
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ClsFolderTreeview_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        gStatus = "clsFTPFolderTreeview.ClsFolderTreeview_NodeMouseClick STart"
        If e.Node Is _tvFTP Then
            Dim strFTP As String
            Dim tnFTP As TreeNode
            Dim nodeUri As Uri = Nothing
            Dim ok As Boolean
            Dim FTPServerEntry As String
            Dim ftp As FTPProps
            strFTP = "ftp://"
            ftp = New FTPProps

            ' The logon dialog opens for a click on the FTP root only when it has no servers yet,
            ' or when it is expanded and the click did not just expand it.
            If e.Node.Nodes.Count = 0 OrElse (_lastExpandedNode IsNot e.Node AndAlso e.Node.IsExpanded) Then
                Using dlg As New frmLogonFTP
                    ok = dlg.Login(ftp) = DialogResult.OK
                    If ok Then strFTP = ftp.FullUri.Scheme & System.Uri.SchemeDelimiter
                End Using
                If ok Then
                    FTPServerEntry = ftp.Credentials.UserName & "_" & ftp.ServerUri.ToString.Replace(strFTP, "").Replace("/", "")
                    strFTP = ftp.FullUri.ToString()
                    FTPServerEntry = "Server" & clsXML.CreateXMLKey(FTPServerEntry)

                    Dim strBaseEntry As String = FTPServerEntry
                    Dim Counter As Integer = 2
                    ' Finds a free settings section: if the base entry is taken and base_number2
                    ' is free, the loop runs once, Counter ends at 3, and the address gets
                    ' _number2 appended.
                    Do While ClsGlobal.GetSetting("PhotoPrinter", FTPServerEntry, "Address", "", "") <> ""
                        FTPServerEntry = strBaseEntry & "_number" & Counter
                        Counter += 1
                    Loop
                    If Counter > 2 Then
                        strFTP &= "_number" & Counter - 1
                    End If
                    If FTPServerEntry <> "" Then
                        ' Writes the server's own section first and the FTPServer index entry
                        ' last; LoadTree enumerates that index.
                        ClsGlobal.SaveSetting("PhotoPrinter", FTPServerEntry, "Address", strFTP)
                        ClsGlobal.SaveSetting("PhotoPrinter", FTPServerEntry, "UserName", ftp.Credentials.UserName)
                        ClsGlobal.SaveSetting("PhotoPrinter", FTPServerEntry, "Password", EncryptString(ftp.Credentials.Password))
                        ClsGlobal.SaveSetting("PhotoPrinter", FTPServerEntry, "Passive", CStr(ftp.Passive))
                        ClsGlobal.SaveSetting("PhotoPrinter", FTPServerEntry, "ReadOnly", CStr(ftp.ReadOnly))
                        ClsGlobal.SaveSetting("PhotoPrinter", "FTPServer", FTPServerEntry, FTPServerEntry)
                        Try
                            ' Nodes.Item with a string key returns Nothing when no node has the
                            ' key, so both the Catch and the check below lead to a new node.
                            tnFTP = _tvFTP.Nodes.Item(ftp.Credentials.UserName & "@" & strFTP)
                        Catch ex As Exception
                            tnFTP = _tvFTP.Nodes.Add(ftp.Credentials.UserName & "@" & strFTP, ftp.Credentials.UserName & "@" & strFTP)
                        End Try
                        If tnFTP Is Nothing Then
                            tnFTP = _tvFTP.Nodes.Add(ftp.Credentials.UserName & "@" & strFTP, ftp.Credentials.UserName & "@" & strFTP)
                        End If
                        ' The Tag gets fresh props from the logon result, whose URI has no _number
                        ' suffix, while the node key carries it.
                        tnFTP.Tag = New FTPProps(ftp.FullUri, "", "", ftp.Credentials, ftp.Passive, ftp.ReadOnly, Nothing)
                        tnFTP.Name = ftp.Credentials.UserName & "@" & strFTP
                        tnFTP.ImageKey = "INTERNET"
                        tnFTP.SelectedImageKey = "INTERNET"

                        ' Lists only the first level, so the new server shows an expand glyph when
                        ' it has subfolders.
                        InitSubDir(tnFTP, e.Node, , , , True)

                        tnFTP.EnsureVisible()

                    End If
                End If
            End If
        Else
            ' FTP nodes reach the base click handling only for the right button, for their context
            ' menus; left clicks on FTP nodes are handled through selection.
            If Not TypeOf (e.Node.Tag) Is FTPProps Then
                MyBase.ClsFolderTreeview_NodeMouseClick(sender, e)
            ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                'Menus for FTP/Webdav folders
                MyBase.ClsFolderTreeview_NodeMouseClick(sender, e)
            End If
        End If
        ' Cleared after every click, so only an expand right before this click counts.
        _lastExpandedNode = Nothing
    End Sub

    ''' <summary>
    ''' Builds full props for a URI from the saved settings: it derives the settings entry from user
    ''' and host, reads address, credentials and flags, and splits the given URI into file and
    ''' directory parts. Returns Nothing when no address is stored for that entry.
    ''' </summary>
    Public Function GetFtPProps(ByVal Uri As Uri, ByVal UserName As String) As FTPProps
        Dim ServerAdress As String
        Dim ftp As FTPProps
        Dim strPwd As String
        Dim Passive As Boolean
        Dim blnReadOnly As Boolean
        Dim strServerEntry As String
        strServerEntry = Uri.Host
        ' For user u and host files.host.org the name is Serveru_files_host_org.
        strServerEntry = "Server" & UserName & "_" & strServerEntry.Replace(".", "_")
        ' The index entry maps that name to the section name; an unknown name yields an empty
        ' section and so an empty address.
        strServerEntry = ClsGlobal.GetSetting("PhotoPrinter", "FTPServer", strServerEntry, "", "")
        ServerAdress = ClsGlobal.GetSetting("PhotoPrinter", strServerEntry, "Address", "", "")
        ' The passed user name is replaced by the stored one.
        UserName = ClsGlobal.GetSetting("PhotoPrinter", strServerEntry, "UserName", "", "")
        strPwd = DecryptString(ClsGlobal.GetSetting("PhotoPrinter", strServerEntry, "Password", "", ""))
        Passive = CBool(ClsGlobal.GetSetting("PhotoPrinter", strServerEntry, "Passive", CStr(False), ""))
        blnReadOnly = CBool(ClsGlobal.GetSetting("PhotoPrinter", strServerEntry, "ReadOnly", CStr(False), ""))
        If Not String.IsNullOrEmpty(ServerAdress) Then
            ' Drops one trailing slash from the stored address.
            If ServerAdress.Substring(ServerAdress.Length - 1, 1) = "/" Then
                ServerAdress = ServerAdress.Substring(0, ServerAdress.Length - 1)
            End If

            'get inputed complete Uri
            Dim ftpTmp As FTPProps = New FTPProps(Uri, "", "", Nothing, False, False, Nothing)

            ftp = New FTPProps(New Uri(ServerAdress), ftpTmp.GetFile, New Uri(ftpTmp.GetDirectory).LocalPath, New NetworkCredential(UserName, strPwd), Passive, blnReadOnly, Nothing)
            ' Attaches the file details that FileExistsExt returns for these props.
            ftp.extFileInfo = clsFTPWebDav.FileExistsExt(ftp, "")
            Return ftp
        End If
        Return Nothing
    End Function

    Protected Overrides Sub ClsFolderTreeview_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        gStatus = "clsFTPFolderTreeviewclsFolderTreeview_BeforeSelect Start"
        If Not e.Node Is Nothing Then
            ' Reselecting _SelNode, or any selection while events are suppressed, does nothing
            ' here, not even the base handling.
            If e.Node Is _SelNode OrElse _blnDontRaiseEvents = True Then
            Else
                ' Stops tGotFocusSelect before the new selection is handled.
                tGotFocusSelect.Stop()
                If TypeOf (e.Node.Tag) Is FTPProps Then
                    Dim ftp As FTPProps = DirectCast(e.Node.Tag, FTPProps)
                    ' _InitialDir remembers the user@uri key of the chosen folder; InitFTPSubDir
                    ' later uses it to find and expand that path again.
                    _InitialDir = ftp.Credentials.UserName & "@" & ftp.FullUri.ToString
                    Dim fsa As New FTPFolderSelectedEventArgs(ftp)

                    RaiseEvent FTPFolderSelected(Me, fsa)
                    ' A listener may set Cancel to keep the old selection, and only accepted nodes
                    ' become _SelNode.
                    If fsa.Cancel Then
                        e.Cancel = True
                    Else
                        _SelNode = e.Node
                    End If

                    ' Refreshes the context menu state for this selection; the
                    ' TreeViewCancelEventArgs is passed as the CancelEventArgs the menu handler
                    ' takes.
                    CMnuPPFTPFolder_Opening(sender, e)
                Else
                    MyBase.ClsFolderTreeview_BeforeSelect(sender, e)
                End If
            End If
        End If
    End Sub
    Public Sub InsertFTPDir(ByVal ftpProps As FTPProps, ByVal blnNew As Boolean)
        Dim ftpUri As String
        ' For a file, or when blnNew is set, the parent directory is used; otherwise the props
        ' themselves name the folder.
        If ftpProps.File <> "" OrElse blnNew Then
            ftpUri = ftpProps.GetDirectory
        Else
            ftpUri = ftpProps.FullUri.ToString
        End If
        ' A bare scheme such as ftp:/ names no folder and ends the call.
        If ftpUri = "ftp:/" OrElse ftpUri = "http:/" OrElse ftpUri = "https:/" Then Exit Sub
        Dim tn() As TreeNode
        tn = Nodes.Find(ftpProps.Credentials.UserName & "@" & ftpUri, True)
        ' Exactly one matching node is required; none or several only write a log entry.
        If tn.Length = 1 Then
            InitFTPSubDir(tn(0), _tvFTP)
            For Each subTn As TreeNode In tn(0).Nodes
                If subTn.Nodes.Count = 0 Then
                    'check if folder has subfolders

                    gStatus = "clsFTPFolderTreeview.InsertFTPDir getting SubDirs for node " & subTn.Name
                    ' DirectCast expects every child of an FTP node to hold FTPProps.
                    If Not DirectCast(subTn.Tag, FTPProps).isInitialized Then
                        InitSubDir(subTn, _tvFTP, , , , True)
                    End If
                End If
            Next
        Else
            Call gLog.WriteEntry("InsertFTPDir: Multiple or no nodes found!")
            gStatus = "InsertFTPDir: Multiple or no nodes found!"
        End If

    End Sub
    ''' <summary>
    ''' Downloads FTP items from drag or clipboard data into the local folder path, records undo
    ''' entries, and on a move asks before deleting each source through lvFTP.Delete. The data may
    ''' hold a list, a single FTPProps, or only the node name written by cmnuCopyCut_Click, in which
    ''' case _CopiedFTPProps is used. CopyMove values other than Copy and Move do nothing.
    ''' </summary>
    Public Sub InsertDataObject(ByVal Data As System.Windows.Forms.IDataObject, ByVal CopyMove As ClsGlobal.enumCopyMove, ByVal path As String)
        Dim lvFTPItems As List(Of FTPProps)
        lvFTPItems = TryCast(Data.GetData(GetType(FTPProps)), List(Of FTPProps))

        If lvFTPItems Is Nothing Then
            Dim ftp As FTPProps
            ftp = TryCast(Data.GetData(GetType(FTPProps)), FTPProps)
            If ftp Is Nothing Then
                ' The node name string from cut or copy is not an FTPProps, so the remembered
                ' props are used instead.
                ftp = _CopiedFTPProps
            End If
            lvFTPItems = New List(Of FTPProps)
            lvFTPItems.Add(ftp)
        End If

        ' Starts at Cancel so the first move asks for confirmation; an always answer then carries
        ' over to the remaining items.
        Dim yna As dlgYesNoAlways.enumYesNoAlways = dlgYesNoAlways.enumYesNoAlways.Cancel
        Select Case CopyMove
            Case ClsGlobal.enumCopyMove.Copy, ClsGlobal.enumCopyMove.Move
                For Each ftp As FTPProps In lvFTPItems
                    If ftp.File <> "" Then
                        Try
                            ' A download that returns False failed too, and goes to the same fallback.
                            If Not clsFTPWebDav.Download(IO.Path.Combine(path, ftp.GetFile), ftp) Then Throw New WebException("Download failed!")
                            ClsGlobal.AddToUndo(IO.Path.Combine(path, ftp.GetFile), "", ClsGlobal.GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Create, lvFTP.SelLVItem, lvFTP.SelImagePath, Nothing, False, Nothing, "")
                        Catch ex As Exception
                            Try
                                Dim cachedItem As ListViewItem
                                ' If the list view still holds the item under its user@uri key
                                ' with a loaded image, that image is written to the target path
                                ' through InsertLVItem instead.
                                If lvFTP.VirtualMode Then
                                    cachedItem = lvFTP.myCache(ftp.Credentials.UserName & "@" & ftp.FullUri.ToString)
                                Else
                                    cachedItem = lvFTP.Items(ftp.Credentials.UserName & "@" & ftp.FullUri.ToString)
                                End If
                                Dim Props As LVItemProps = CType(cachedItem.Tag, LVItemProps)
                                If Not Props.Img Is Nothing Then
                                    Try
                                        ' The undo entry is added first and removed again if the
                                        ' insert fails, so the undo list records only what was
                                        ' done.
                                        ClsGlobal.AddToUndo(IO.Path.Combine(path, ftp.GetFile), "", ClsGlobal.GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Copy, lvFTP.SelLVItem, lvFTP.SelImagePath, Nothing, False, Nothing, "")
                                        lvFTP.InsertLVItem(Props.Img, False, True, True, Nothing, Nothing, IO.Path.Combine(path, ftp.GetFile), False).EnsureVisible()
                                    Catch ex1 As Exception
                                        ClsGlobal.Undo.RemoveAt(ClsGlobal.Undo.Count - 1)
                                        Throw ex1
                                    End Try
                                Else
                                    MsgBox(ex.Message)
                                    ' An item without a loaded image only shows the download
                                    ' error; Continue For skips the move step, so the source is
                                    ' not deleted.
                                    Continue For
                                End If
                            Catch
                                ' Any failure of the fallback, including a missing list entry,
                                ' also shows the original download error and skips the move step.
                                MsgBox(ex.Message)
                                Continue For
                            End Try
                        End Try
                    Else
                        ' Folders are downloaded as a whole into path.
                        clsFTPWebDav.DownloadDirectory(path, ftp, True)
                        ClsGlobal.AddToUndo(IO.Path.Combine(path, ftp.GetFile), "", ClsGlobal.GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Create, lvFTP.SelLVItem, lvFTP.SelImagePath, Nothing, False, Nothing, "")
                    End If
                    If CopyMove = ClsGlobal.enumCopyMove.Move Then
                        If yna <> dlgYesNoAlways.enumYesNoAlways.alwaysyes AndAlso yna <> dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                            Dim dlg As New dlgYesNoAlways
                            Dim strTmp As String
                            Try
                                If ftp.File <> "" Then
                                    strTmp = String.Format(GetLang("ReallyDelete", "Möchten Sie wirklich die Datei {0} löschen?", Me), ftp.FullUri.ToString)
                                Else
                                    strTmp = String.Format(GetLang("ReallyDeleteFolder", "Möchten Sie wirklich den Ordner {0} löschen?", Me), ftp.FullUri.ToString)
                                End If
                                yna = dlg.Alert(strTmp)
                            Finally
                                dlg.Dispose()
                            End Try
                        End If
                        If yna = dlgYesNoAlways.enumYesNoAlways.alwaysyes OrElse yna = dlgYesNoAlways.enumYesNoAlways.yes Then
                            ' Deletes the source through the list view only after a yes or
                            ' always-yes answer.
                            lvFTP.Delete(ftp, Nothing)
                        End If
                    End If

                Next
        End Select
    End Sub

    ''' <summary>
    ''' Lists one FTP or WebDav folder and adds a child node for each subfolder not yet present,
    ''' keyed user@parenturi/name. It recurses when GetAll is set or a child's key lies on the
    ''' InitDir path, and selects the child whose key equals InitDir. With FirstOnly it stops at the
    ''' first child off that path, which is enough for an expand glyph. The node is marked
    ''' initialized at the end, even after a failed listing.
    ''' </summary>
    Private Sub InitFTPSubDir(ByRef n As System.Windows.Forms.TreeNode, ByRef rootNode As System.Windows.Forms.TreeNode, Optional ByVal GetAll As Boolean = False, Optional ByVal InitDir As String = "", Optional ByVal FirstOnly As Boolean = False)
        Const ModuleName As String = "clsFTPFolderTreeview.InitFTPSubDir"
        Dim ftp As FTPProps = Nothing
        If n Is Nothing Then Exit Sub
        gStatus = ModuleName & " getServerPath"
        ' KeepAlive is turned on for ftp listings and turned off in Finally only if it was off
        ' before, so a caller that set it, such as LoadTree, keeps its setting.
        Dim blnKeepAlive As Boolean = clsFTPWebDav.KeepAlive
        ' The Tag is assigned to FTPProps as it is, so the node must be an FTP node.
        ftp = n.Tag
        Dim initUri As Uri
        Dim firstPath As String = ftp.FullUri.ToString
        If ftp.ServerUri.Scheme = Uri.UriSchemeFtp Then
            clsFTPWebDav.KeepAlive = True
        End If
        gStatus = ModuleName & " TestPath " & firstPath
        ClsGlobal.SetStatusLabel(GetLang("Loading", "Lade ", Me) & firstPath)
        Dim SearchDirInfo As String()
        Dim DirsCount As Integer
        Dim a As Integer
        Dim searchDir As String
        Dim CurNode As TreeNode
        Dim ExpandNode As Boolean
        Dim SkipDir As Boolean
        ' An empty URI returns before anything is listed.
        If String.IsNullOrEmpty(firstPath) Then Exit Sub
        Dim p() As String
        ' _InitialDir has the form user@uri, and the part after the last @ is the URI; a value
        ' without @ gets the current user name prefixed below.
        p = _InitialDir.Split("@"c)

        initUri = New Uri(p(p.Length - 1))

        ' Only an FTP or web URI in _InitialDir serves as the default InitDir; a local path clears
        ' InitDir.
        If initUri.Scheme = Uri.UriSchemeFtp OrElse
            initUri.Scheme = Uri.UriSchemeHttp OrElse
            initUri.Scheme = Uri.UriSchemeHttps Then

            If String.IsNullOrEmpty(InitDir) Then
                InitDir = _InitialDir

            End If
            If p.Length = 1 Then
                _InitialDir = ftp.Credentials.UserName & "@" & _InitialDir
            End If
            If String.IsNullOrEmpty(InitDir) Then
                InitDir = ""
                gStatus = ModuleName & " Initdir is empty!"
            End If

        Else
            InitDir = ""
        End If

        ' Folders whose URI matches RegExBak are never listed.
        If RegExBak.IsMatch(firstPath) Then Exit Sub
        gStatus = ModuleName & " path " & firstPath
        Cursor = Cursors.WaitCursor
        Try
            Me.BeginUpdate()

            Try
                gStatus = ModuleName & " Get Directories"
                ' A failed listing is logged and treated like no result, so the node keeps the
                ' children it has.
                SearchDirInfo = clsFTPWebDav.ListDirectoryDetails(ftp)

            Catch ex As Exception
                gStatus = ModuleName & "" & ex.Message
                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                SearchDirInfo = Nothing
            End Try
            If SearchDirInfo Is Nothing Then
                'this could be if the folder, which is to be searched,
                'was being deleted
            Else
                ' Sorts the raw listing lines before parsing, which sets the order in which new
                ' children are added.
                Array.Sort(SearchDirInfo)
                DirsCount = SearchDirInfo.GetUpperBound(0) + 1
                If gStatusProgressbar IsNot Nothing Then
                    gStatusProgressbar.Value = 0
                    gStatusProgressbar.Maximum = DirsCount
                    gStatusProgressbar.Visible = True
                End If
                gStatus = ModuleName & " Add Directories Count:" & DirsCount
                If DirsCount > 0 Then
                    For a = 0 To DirsCount - 1
                        searchDir = SearchDirInfo(a)
                        gStatus = ModuleName & " Browse Dir Dir: " & searchDir
                        If gStatusProgressbar IsNot Nothing Then
                            gStatusProgressbar.Maximum = SearchDirInfo.GetUpperBound(0) + 1
                            gStatusProgressbar.Value = a + 1
                        End If
                        ' Lines matching RegExTotal are not parsed as entries.
                        If Not RegExTotal.Match(searchDir).Success Then

                            Dim extInfo As New clsFTPWebDav.ExtFileInfo(searchDir)
                            ' Plain files and names starting with a dot are skipped. Through the
                            ' Else branch below they count as expanding, so FirstOnly never stops
                            ' at them.
                            If extInfo.Name.Substring(0, 1) = "." OrElse extInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.Normal Then
                                SkipDir = True
                                ExpandNode = True
                            Else
                                SkipDir = False
                                ExpandNode = False
                            End If

                            gStatus = ModuleName & " Add Directory " & searchDir

                            Dim p1 As String = ftp.FullUri.ToString()
                            Dim strNodeKey = ftp.Credentials.UserName & "@" & p1 & If(p1.Substring(p1.Length - 1) = "/", "", "/") & extInfo.Name
                            ' The node's own key and keys matching RegExBak get no child either.
                            If strNodeKey <> n.Name AndAlso Not RegExBak.IsMatch(strNodeKey) AndAlso Not SkipDir Then
                                gStatus = ModuleName & " Get Subnode " & searchDir
                                ' Existing children are reused by key, so listing a folder again
                                ' adds only new subfolders; no child is removed here.
                                CurNode = n.Nodes.Item(strNodeKey)
                                If CurNode Is Nothing Then
                                    gStatus = ModuleName & " Create Subnode " & strNodeKey
                                    CurNode = n.Nodes.Add(strNodeKey, extInfo.Name)
                                    ' The child's props point at the parent's folder on the same
                                    ' server, with the subfolder name in the folder argument and
                                    ' the parsed listing details attached.
                                    CurNode.Tag = New FTPProps(CreateNewURI(ftp.ServerUri, If(String.IsNullOrEmpty(ftp.Folder), "", "/") & ftp.Folder), "", extInfo.Name, ftp.Credentials, ftp.Passive, ftp.ReadOnly, extInfo)
                                End If
                                ' A case-insensitive full match selects the child, and a key
                                ' contained in InitDir marks an ancestor of the target. Every
                                ' child of a node whose key lies in InitDir also counts as
                                ' expanding, so FirstOnly lists that whole level.
                                If String.Equals(strNodeKey, InitDir, StringComparison.InvariantCultureIgnoreCase) Then
                                    _SelNode = CurNode
                                    gStatus = ModuleName & " SelNode found: " & _SelNode.Name
                                    ExpandNode = True
                                ElseIf InitDir.IndexOf(strNodeKey) <> -1 Then
                                    ExpandNode = True
                                ElseIf InitDir.IndexOf(n.Name) <> -1 Then
                                    ExpandNode = True
                                Else
                                    ExpandNode = False
                                End If

                                gStatus = ModuleName & " GetAll or not " & searchDir
                                Try

                                    ' An empty InitDir is replaced by the desktop folder path,
                                    ' which contains no FTP key, so only GetAll then makes the
                                    ' listing recurse.
                                    If String.IsNullOrEmpty(InitDir) Then
                                        InitDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                                    End If

                                    If GetAll OrElse
                                        InitDir.IndexOf(strNodeKey) <> -1 Then
                                        ' Recursion goes through InitSubDir, which sends FTP nodes
                                        ' back to this method with _tvFTP as the root.
                                        InitSubDir(CurNode, rootNode, , GetAll, InitDir, FirstOnly)
                                    End If
                                Catch ex As Exception
                                    clsErrorHandling.HandleError(ex, "")
                                End Try
                            Else
                                ExpandNode = True
                            End If
                            ' With FirstOnly and without GetAll, the first added child off the
                            ' InitDir path ends the listing.
                            If FirstOnly AndAlso Not GetAll AndAlso Not ExpandNode Then
                                Exit For
                            End If

                        End If
                    Next
                End If
            End If
        Catch exIO As IO.IOException
            'Just pass
        Catch exUAc As UnauthorizedAccessException
            'Just pass
        Catch ex As Exception
            ' IO and access errors pass silently above; everything else goes to HandleError.
            clsErrorHandling.HandleError(ex, "")
        Finally
            Me.EndUpdate()
            Cursor = Cursors.Default
            If gStatusProgressbar IsNot Nothing Then
                gStatusProgressbar.Visible = False
            End If
            ' Turns KeepAlive off again for ftp if it was off on entry, followed by one FileExists
            ' call on the folder.
            If Not blnKeepAlive AndAlso ftp.ServerUri.Scheme = Uri.UriSchemeFtp Then
                clsFTPWebDav.KeepAlive = False
                clsFTPWebDav.FileExists(ftp, "")
            End If
            ' Marked even after a failed listing, so the probes in clsTVBeforeExpand and
            ' InsertFTPDir skip this node; expanding it still lists it again.
            ftp.isInitialized = True
        End Try
    End Sub
#Region "Event Handlers"
    Private Sub clsFTPFolderTreeview_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeExpand
        ' Records the expanding node for the logon check in ClsFolderTreeview_NodeMouseClick.
        _lastExpandedNode = e.Node
    End Sub

    ''' <summary>
    ''' Creates a subfolder under the selected FTP folder once two checks show that the name is
    ''' free. On success it lists the node again, adds the folder to the list view and records an
    ''' undo entry. InputBox returns an empty string on cancel, so nothing happens then.
    ''' </summary>
    Public Sub CMnuAddFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMnuAddFolder.Click
        Dim current As FTPProps
        Dim strDir As String
        Dim ftpNewFolder As FTPProps
        strDir = InputBox(GetLang("NewFolder", "Neuer Ordner", Me))
        current = SelectedNode.Tag
        ' An existing name is ignored by this first check without a message; only the second check
        ' below shows a warning.
        If Not String.IsNullOrEmpty(strDir) AndAlso Not clsFTPWebDav.FileExists(current, strDir) Then
            Try
                ftpNewFolder = New FTPProps(current.FullUri, "", strDir, current.Credentials, current.Passive, current.ReadOnly, Nothing)
                If Not clsFTPWebDav.FileExists(ftpNewFolder, "") Then
                    If clsFTPWebDav.MakeDir(current.FullUri, strDir, current.Credentials, current.Passive) Then
                        ' Nothing is passed as the root, which InitFTPSubDir only hands on to
                        ' recursion.
                        InitFTPSubDir(SelectedNode, Nothing)
                        ftpNewFolder.extFileInfo = clsFTPWebDav.FileExistsExt(ftpNewFolder, "")
                        lvFTP.InsertLVItem(ftpNewFolder, False, True, False, Nothing, Nothing, True, False)
                        ClsGlobal.AddToUndo(ftpNewFolder, Nothing, ClsGlobal.GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Create, Nothing, Nothing, Nothing, False, Nothing, "")
                    End If
                Else
                    MessageBox.Show(ClsGlobal.GetLang("DirExists", "Verzeichnis existiert schon!", "general"), "DirExists", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The context menu is opening: enable or disable its items
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CMnuPPFTPFolder_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CMnuPPFTPFolder.Opening
        gStatus = "clsFTPFolderTreeview.cmnuB_Opening Start"
        ' With an Edit menu attached, InitCMenu is called with its items and the previous context
        ' menu's items, and this menu then becomes the selected one.
        If Not (_EditMenu Is Nothing) Then
            If Not SelectedContextMenu Is Nothing Then
                gStatus = "clsFTPFolderTreeview.cmnuB_Opening InitCMenu"
                InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
            End If
            SelectedContextMenu = CMnuPPFTPFolder
        End If
        ' Only server nodes, the direct children of the FTP root, can be removed from the list.
        If Not SelectedNode Is Nothing AndAlso SelectedNode.Parent Is _tvFTP Then
            cmnuRemoveServer.Enabled = True
            cmnuRemoveServer.Visible = True
        Else
            cmnuRemoveServer.Enabled = False
        End If
        ' AndAlso binds tighter than OrElse, so paste is disabled when there is no data object, or
        ' when it has none of the FTPProps format, list items, a file drop list or an image.
        If Clipboard.GetDataObject Is Nothing OrElse Not Clipboard.GetDataObject.GetDataPresent(GetType(FTPProps)) AndAlso Not Clipboard.ContainsData(GetType(clsPictureFTPListview.clsColFTPLVItems).ToString) AndAlso Not Clipboard.ContainsFileDropList AndAlso Not Clipboard.ContainsImage Then 'bmp or anything else
            cmnuPaste.Enabled = False
        Else
            cmnuPaste.Enabled = True
        End If
        gStatus = "clsFTPFolderTreeview.cmnuB_Opening Finished"
    End Sub

    Private Sub cmnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuProperties.Click
        ' Edits a saved server: the logon dialog gets the node's props, and the settings entry is
        ' written again from the returned values.
        If SelectedNode.Parent Is _tvFTP Then
            Dim FtpServerAdress As String
            Dim FTPServerEntry As String
            Dim ftp As FTPProps
            Dim ok As Boolean
            ftp = SelectedNode.Tag
            Dim strOwnEntry As String = "Server" & clsXML.CreateXMLKey(ftp.Credentials.UserName & "_" & ftp.FullUri.ToString.Replace(ftp.FullUri.Scheme & System.Uri.SchemeDelimiter, "").Replace("/", ""))
            FtpServerAdress = "ftp://"
            Using dlg As New frmLogonFTP
                ok = dlg.Login(ftp) = DialogResult.OK
                If ok Then FtpServerAdress = ftp.FullUri.Scheme & System.Uri.SchemeDelimiter
            End Using
            If ok Then
                FTPServerEntry = ftp.Credentials.UserName & "_" & ftp.FullUri.ToString.Replace(FtpServerAdress, "").Replace("/", "")
                FtpServerAdress = ftp.FullUri.ToString()
                FTPServerEntry = "Server" & clsXML.CreateXMLKey(FTPServerEntry)
                Dim strBaseEntry As String = FTPServerEntry
                Dim Counter As Integer = 2
                ' Counts up like the add-server code, but stops as soon as the candidate is the
                ' server's own entry.
                Do While FTPServerEntry <> strOwnEntry AndAlso ClsGlobal.GetSetting("PhotoPrinter", FTPServerEntry, "Address", "", "") <> ""
                    FTPServerEntry = strBaseEntry & "_number" & Counter
                    Counter += 1
                Loop
                If Counter > 2 Then
                    FtpServerAdress &= "_number" & Counter - 1
                End If
                If FTPServerEntry <> "" Then
                    ClsGlobal.SaveSetting("PhotoPrinter", FTPServerEntry, "Address", FtpServerAdress)
                    ClsGlobal.SaveSetting("PhotoPrinter", FTPServerEntry, "UserName", ftp.Credentials.UserName)
                    ClsGlobal.SaveSetting("PhotoPrinter", FTPServerEntry, "Password", EncryptString(ftp.Credentials.Password))
                    ClsGlobal.SaveSetting("PhotoPrinter", FTPServerEntry, "Passive", CStr(ftp.Passive))
                    ClsGlobal.SaveSetting("PhotoPrinter", FTPServerEntry, "ReadOnly", CStr(ftp.ReadOnly))
                    ClsGlobal.SaveSetting("PhotoPrinter", "FTPServer", FTPServerEntry, FTPServerEntry)
                    MsgBox(SelectedNode.Name)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Encrypt the entered string
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EncryptString(ByVal s As String) As String
        ' Encrypts with RC2 using a fixed key and IV taken as ASCII bytes. The text is encoded as
        ' ISO-8859-1, one byte per character, and the ciphertext is returned as Base64 for the
        ' settings. Characters outside Latin-1 do not survive this encoding.
        Dim algorithm As New RC2CryptoServiceProvider()
        ' Writes the effective key size to the console on each call; the result does not depend on
        ' it.
        Console.WriteLine("Effective key size is {0} bits.", algorithm.EffectiveKeySize)
        Dim key() As Byte = Encoding.ASCII.GetBytes("PLACEHOLDER_KEY1")
        Dim iV() As Byte = Encoding.ASCII.GetBytes("PLACE_IV")
        algorithm.Key = key
        algorithm.IV = iV
        ' CreateEncryptor gets the key and IV as arguments, so the result does not depend on the
        ' property assignments above.
        Dim transform As ICryptoTransform = algorithm.CreateEncryptor(key, iV)
        Dim outStream As New MemoryStream
        Dim cStream As New CryptoStream(outStream, transform, CryptoStreamMode.Write)
        Dim b As Byte() = Encoding.GetEncoding("iso-8859-1").GetBytes(s)
        cStream.Write(b, 0, b.Length)
        ' Writes the final padded block; without it the last part of the text would be missing
        ' from outStream.
        cStream.FlushFinalBlock()
        Dim EncryptedBuffer() As Byte
        EncryptedBuffer = Nothing
        EncryptedBuffer = outStream.ToArray()
        Return Convert.ToBase64String(EncryptedBuffer)
    End Function
    ''' <summary>
    ''' Decrypt the encrypted string
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DecryptString(ByVal s As String) As String
        ' Empty settings values decrypt to an empty string, which LoadTree and GetFtPProps get for
        ' servers with no stored password.
        If String.IsNullOrEmpty(s) Then Return ""
        Dim algorithm As New RC2CryptoServiceProvider()
        Console.WriteLine("Effective key size is {0} bits.", algorithm.EffectiveKeySize)
        Dim key() As Byte = Encoding.ASCII.GetBytes("PLACEHOLDER_KEY1")
        Dim iV() As Byte = Encoding.ASCII.GetBytes("PLACE_IV")
        algorithm.Key = key
        algorithm.IV = iV
        Dim transform As ICryptoTransform = algorithm.CreateDecryptor(key, iV)
        ' Convert.FromBase64String throws on text that is not valid Base64, and that exception
        ' reaches the caller.
        Dim outStream As New MemoryStream(Convert.FromBase64String(s))
        Dim cStream As New CryptoStream(outStream, transform, CryptoStreamMode.Read)
        Dim sTmp As New StringBuilder
        Dim i As Integer
        ' Reads the plain bytes one at a time; ChrW of a byte value gives the same character that
        ' ISO-8859-1 decoding would, so this reverses the encoding in EncryptString.
        Do
            i = cStream.ReadByte
            If Not i = -1 Then
                sTmp.Append(ChrW(i))
            End If
        Loop Until i = -1
        Return sTmp.ToString

    End Function

    ''' <summary>
    ''' Asks first, then lets the list view delete the selected node's folder on the server.
    ''' </summary>
    Private Sub cMnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cMnuDelete.Click
        Dim FTP As FTPProps
        FTP = SelectedNode.Tag
        If MessageBox.Show(String.Format(ClsGlobal.GetLang("ReallyDeleteFTPDir", "Möchten Sie wirklich das Verzeichnis {0} löschen", "general"), FTP.Credentials.UserName & "@" & FTP.FullUri.ToString), "Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            lvFTP.Delete(FTP, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Removes a server from the saved list and the tree after confirmation; nothing on the server
    ''' itself is changed.
    ''' </summary>
    Private Sub cmnuRemoveServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuRemoveServer.Click
        Dim serveradr As String
        If MessageBox.Show(String.Format(ClsGlobal.GetLang("ReallyDeleteFTP", "Möchten Sie wirklich den Server {0} aus der Liste löschen?", "general"), SelectedNode.Text), "Remove", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            serveradr = SelectedNode.Name.Replace("ftp://", "").Replace("http://", "").Replace("https://", "").Replace("/", "")
            ' Replacing the last @ turns user@host into user_host, so an @ inside the user name
            ' stays as it is.
            serveradr = clsXML.CreateXMLKey(serveradr.Remove(serveradr.LastIndexOf("@"c), 1).Insert(serveradr.LastIndexOf("@"c), "_")) ' the key the server was added under: user & "_" & address
            ClsGlobal.DeleteSetting("PhotoPrinter", "Server" & serveradr, "")
            ClsGlobal.DeleteSetting("PhotoPrinter", "FTPServer", "Server" & clsXML.CreateXMLKey(serveradr))
            SelectedNode.Remove()
        End If
    End Sub


    ''' <summary>
    ''' Pastes into the selected FTP folder. The source is list view items, a cut or copied folder,
    ''' or otherwise lvFTP.colCopy; then the list items are copied or moved, a file drop list is
    ''' uploaded, or a bitmap is uploaded as a new image.
    ''' </summary>
    Private Sub cmnuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuPaste.Click
        Dim ClipboardFtpItems As clsPictureFTPListview.clsColFTPLVItems
        Dim DoneFirst As Boolean
        Dim DirProps As FTPProps = SelectedNode.Tag
        Dim ftp As FTPProps
        If Clipboard.GetDataObject().GetDataPresent(GetType(clsPictureFTPListview.clsColFTPLVItems)) Then
            ClipboardFtpItems = TryCast(Clipboard.GetDataObject().GetData(GetType(clsPictureFTPListview.clsColFTPLVItems)), clsPictureFTPListview.clsColFTPLVItems)
            ' If the clipboard reports the list items type but gives no object back, the list
            ' view's own copy collection is used.
            If ClipboardFtpItems Is Nothing Then
                gStatus = "clsFTPFolderTreeview.CMnuPaste_Click Clipboard empty!"
                ClipboardFtpItems = lvFTP.colCopy
            End If
        ElseIf Clipboard.GetDataObject().GetDataPresent(GetType(FTPProps)) Then
            ftp = TryCast(Clipboard.GetDataObject().GetData(GetType(FTPProps)), FTPProps)
            ' The clipboard may hold only the node name written by cmnuCopyCut_Click, so the
            ' remembered props are used.
            If ftp Is Nothing Then
                ftp = _CopiedFTPProps
            End If
            If Not ftp Is Nothing Then
                ' A cut is pasted once: after the move the flag is cleared, so a second paste
                ' copies.
                If _blnCut Then
                    lvFTP.MoveDir(ftp, DirProps, True, Nothing, False, False)
                    _blnCut = False
                Else
                    lvFTP.CopyDir(ftp, DirProps, True, Nothing, False, False)
                End If
            End If
            ' The folder paste is done; Nothing skips the item loop, while the Else branch below
            ' may still upload files or an image.
            ClipboardFtpItems = Nothing
        Else
            gStatus = "clsFTPFolderTreeview.CMnuPaste_Click Clipboard does not contain data Object!"
            ClipboardFtpItems = lvFTP.colCopy
        End If
        ' List items are pasted only when the clipboard has no file drop list.
        If Not Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) AndAlso Not (ClipboardFtpItems Is Nothing) Then
            Try
                For Each lvItem As clsPictureFTPListview.FTPLVItem In ClipboardFtpItems
                    Dim itemUri As Uri = CreateNewURI(lvItem.FTPProps.ServerUri, "/" & lvItem.FTPProps.Folder)
                    ' An item whose own folder is the target stops the whole paste with a message;
                    ' items before it have already been pasted.
                    If itemUri <> DirProps.FullUri Then
                        If ClipboardFtpItems.blnCut Then
                            lvFTP.Move(lvItem.FTPProps, DirProps, True, Nothing, False, False)
                        Else
                            lvFTP.Copy(lvItem.FTPProps, DirProps, True, Nothing, False, False)
                        End If
                    Else
                        MsgBox(GetLang("CantPasteFTPLVItemInSAMEFolder", "Die Daten können nicht nochmals in denselben Ordner eingefügt werden!", Me))
                        Exit For
                    End If
                Next
                lvFTP.OnScrollFinished(False)
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "clsFTPFolderTreeview.CMnuPaste_Click")
            Finally
            End Try
        Else
            Dim CopiedBitMap As Image
            If Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) Then

                Dim strTemp As String
                Dim c As Collections.Specialized.StringCollection
                Dim blnIsCutted As Boolean
                c = Clipboard.GetFileDropList
                blnIsCutted = lvFTP.blnCut AndAlso ClsGlobal.StringCollectionEquals(c, lvFTP.cutFileList)
                If c.Count > 0 Then
                    Try
                        For Each strTemp In c
                            ' Uploads each file into the target folder; setting gBLNEsc stops
                            ' after the current file.
                            lvFTP.UploadFile(strTemp, DirProps, True, False)
                            DoneFirst = True
                            If ClsGlobal.gBLNEsc Then
                                Exit For
                            End If
                        Next
                        lvFTP.OnScrollFinished(False)
                    Catch ex As Exception
                        ' After an upload error the remaining files are skipped and the error goes
                        ' to HandleError.
                        DoneFirst = False
                        clsErrorHandling.HandleError(ex, "clsFTPFolderTreeview.CMnuPaste_Click")
                    Finally
                    End Try
                End If
            ElseIf Not DoneFirst AndAlso Clipboard.GetDataObject.GetDataPresent(DataFormats.Bitmap, True) Then
                'paste image into the list box
                CopyMove = ClsGlobal.enumCopyMove.undefined
                CopiedBitMap = CType(Clipboard.GetDataObject().GetData(DataFormats.Bitmap, True), Bitmap)
                If CopiedBitMap IsNot Nothing AndAlso CopiedBitMap.Width > 0 AndAlso CopiedBitMap.Height > 0 Then
                    Dim drpprops As FTPProps = DirProps.Clone
                    ' The file name comes from GetInsertPathFTP with PasteImage.jpg passed in.
                    drpprops.File = lvFTP.GetInsertPathFTP(DirProps, "PasteImage.jpg", False, True)
                    lvFTP.InsertLVItem(CopiedBitMap, drpprops, False, True, False, Nothing, Nothing, Nothing, False)
                    DoneFirst = True
                    lvFTP.OnScrollFinished(False)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Start dragging an FTP folder, other nodes use the standard behaviour
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub clsTVItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs)
        gStatus = "clsFTPFolderTreeview.clsTVItemDrag Start"
        'Set the drag node and initiate the DragDrop
        If e.Item Is Nothing Then Exit Sub
        Dim tn As TreeNode
        Dim [dO] As DataObject
        Dim de As DragDropEffects
        tn = DirectCast(e.Item, TreeNode)
        If TypeOf (tn.Tag) Is FTPProps Then

            Try
                Dim FTP As FTPProps = DirectCast(tn.Tag, FTPProps)

                Dim ftps As New List(Of FTPProps)

                ftps.Add(FTP)
                ' The single FTPProps is wrapped in a list and stored under the FTPProps type
                ' name, so drop handlers can test GetDataPresent(GetType(FTPProps)) and read a
                ' List(Of FTPProps).
                [dO] = New DataObject(GetType(FTPProps).ToString, ftps)
                ClsGlobal.blnDropped = False
                ' DoDragDrop blocks until the drag ends, so the highlight reset below runs after
                ' the drop has been handled.
                de = DoDragDrop([dO], DragDropEffects.Copy Or DragDropEffects.Move)
                gStatus = "clsFTPFolderTreeview.clsTVItemDrag DoDragDrop Effect: " & [Enum].GetName(de.GetType, de)
                If Not _HighlightedNode Is Nothing Then
                    _HighlightedNode.BackColor = Color.White
                End If
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "clsFTPFolderTreeview.clsTVItemDrag")
            End Try
        Else
            MyBase.clsTVItemDrag(sender, e)
        End If
    End Sub

    Private Sub cmnuCopyCut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuCut.Click, cmnuCopy.Click

        ' The clipboard gets the node's name under the FTPProps type, and _CopiedFTPProps keeps the
        ' props for paste: Mono serializes clipboard data even within the program.
        Clipboard.SetDataObject(New DataObject(GetType(FTPProps).FullName, SelectedNode.Name))
        _CopiedFTPProps = DirectCast(SelectedNode.Tag, FTPProps)
        cmnuPaste.Enabled = True
        ' cmnuPaste_Click reads _blnCut for folder pastes, and the same flag is set on the list
        ' view.
        If sender Is cmnuCut Then
            _blnCut = True
            _lvFTP.blnCut = True
        Else
            _blnCut = False
            _lvFTP.blnCut = False
        End If

    End Sub

    ''' <summary>
    ''' Carries the selected folder's props. Cancel is read only by ClsFolderTreeview_BeforeSelect,
    ''' where True keeps the old node selected.
    ''' </summary>
    Public Class FTPFolderSelectedEventArgs
        Inherits EventArgs
        Public ftpProps As FTPProps
        Public Cancel As Boolean
        Sub New(ByVal ftpProps As FTPProps)
            Me.ftpProps = ftpProps
        End Sub
    End Class
    ''' <summary>
    ''' Carries the local path of a file to delete after a drag and drop moved it to a server, and
    ''' the parent undo entry when several files were moved, otherwise Nothing.
    ''' </summary>
    Public Class DeleteDirOrFileEventArgs
        Inherits EventArgs
        Public [Name] As String
        Public ParentUndo As clsUndo
        Sub New(ByVal F As String, ByVal ParendUndo As clsUndo)
            [Name] = F
            ParentUndo = ParendUndo
        End Sub
    End Class
#End Region
End Class
