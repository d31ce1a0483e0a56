' Adds FTP and WebDav servers to a folder tree next to the local folders that the base tree shows.
' Each server and remote folder node carries an FTPProps in its Tag, and every override checks for
' that Tag: FTP nodes are handled here and all other nodes go to the base class. Server entries
' are read from and written to the "PhotoPrinter" settings, with passwords stored in encrypted
' form. Folder listings are loaded lazily by InitFTPSubDir as nodes expand. Copy, move, paste,
' drag-and-drop and upload work go through the linked lvFTP list view, so lvFTP must be assigned
' before any of them run.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography
Imports clsFolderTreeview
Imports LibBrabeTro
Imports LibBrabeTro.clsFTPWebDav

Public Class clsFTPFolderTreeview

    ''' <summary>
    ''' Raised when an FTP folder is chosen. A handler can set Cancel on the arguments to stop the
    ''' tree node from being selected.
    ''' </summary>
    Public Event FTPFolderSelected(ByVal Sender As Object, ByVal e As FTPFolderSelectedEventArgs)

    ''' <summary>
    ''' Event arguments that carry the FTP location of the chosen folder and a Cancel flag that
    ''' handlers may set.
    ''' </summary>
    Public Class FTPFolderSelectedEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Location of the chosen folder, passed straight through from the selected node's Tag.
        ''' </summary>
        Public ftpProps As clsFTPWebDav.FTPProps
        ''' <summary>
        ''' Read back in ClsFolderTreeview_BeforeSelect after the event; True makes the tree refuse
        ''' the selection.
        ''' </summary>
        Public Cancel As Boolean
        Public Sub New(ByVal ftpProps As clsFTPWebDav.FTPProps)
            Me.ftpProps = ftpProps
        End Sub
    End Class

    ''' <summary>
    ''' Parent node of every server node, created in LoadTree under the desktop node. RemoveServer
    ''' and Properties are offered only for its direct children.
    ''' </summary>
    Private _tvFTP As TreeNode
    ''' <summary>
    ''' Node recorded by the BeforeExpand handler and cleared at the end of every node click. It
    ''' lets a click that only expanded the FTP root be told apart from a plain click on it.
    ''' </summary>
    Private _lastExpandedNode As TreeNode

    ''' <summary>
    ''' Set by the Cut menu item and cleared by Copy or by a completed folder paste; it decides
    ''' between MoveDir and CopyDir in cmnuPaste_Click.
    ''' </summary>
    Private _blnCut As Boolean
    ''' <summary>
    ''' Props last put on the clipboard by cmnuCopy_Click1. Used as a fallback when reading FTPProps
    ''' back from the clipboard yields Nothing.
    ''' </summary>
    Private _CopiedFTPProps As FTPProps
    ''' <summary>
    ''' List view that performs every copy, move, upload, delete and item insert started from this
    ''' tree.
    ''' </summary>
    Private _lvFTP As clsPictureFTPListview

    Private Const ClassName As String = "clsFTPFolderTreeview"

    ''' <summary>
    ''' While True, clsTVBeforeExpand returns at once, so expanding nodes does not list any server.
    ''' LoadTree sets it only around EnsureVisible.
    ''' </summary>
    Private _blnDontInitSubDir As Boolean


#Region " Properties "
    ''' <summary>
    ''' Last FTP location placed on the clipboard from this tree, or Nothing if none has been copied
    ''' yet.
    ''' </summary>
    Public ReadOnly Property CopiedFTPProps() As clsFTPWebDav.FTPProps
        Get
            Return _CopiedFTPProps
        End Get
    End Property

    ''' <summary>
    ''' Whether the last clipboard operation from this tree was a cut. Callers may reset it from
    ''' outside.
    ''' </summary>
    Public Property blnCut() As Boolean
        Get
            Return _blnCut
        End Get
        Set(ByVal Value As Boolean)
            _blnCut = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a list view also gives it a back-reference to this tree. Assigning Nothing leaves
    ''' the old list view's reference as it was.
    ''' </summary>
    Public Property lvFTP() As clsPictureFTPListview
        Get
            Return _lvFTP
        End Get
        Set(ByVal Value As clsPictureFTPListview)
            _lvFTP = Value
            If Not _lvFTP Is Nothing Then
                _lvFTP.tvFTP = Me
            End If
        End Set
    End Property

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()


        'Add any initialization after the InitializeComponent() call

    End Sub


    ''' <summary>
    ''' Selects the node whose key equals the folder's full URI, searching every level under the FTP
    ''' root, and lets the selection path raise the event. If no node matches, indexing the empty
    ''' Find result throws, and the catch raises FTPFolderSelected directly instead. The same
    ''' fallback applies while _tvFTP is still Nothing.
    ''' </summary>
    Public Sub RaiseFTPFolderSelected(ByVal Sender As Object, ByVal e As FTPFolderSelectedEventArgs)
        Try
            Dim tn As TreeNode = _tvFTP.Nodes.Find(e.ftpProps.FullUri.ToString, True)(0)
            tn.EnsureVisible()
            Me.SelectedNode = tn

        Catch
            ' Reached only when no node could be selected, so handlers still learn about the
            ' folder even though it is not shown in the tree.
            RaiseEvent FTPFolderSelected(Sender, e)
        End Try
    End Sub


    ''' <summary>
    ''' For an FTP node, lists its child folders, then lists each childless and not yet initialized
    ''' child once with FirstOnly. That gives each child enough entries to show an expand marker
    ''' without loading whole subtrees. Non-FTP nodes go to the base class.
    ''' </summary>
    Protected Overrides Sub clsTVBeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        gStatus = "clsFolderTreeview.clsTVBeroreExpandOverride Start"
        ' Set by LoadTree while it makes the restored selection visible, so expanding the path
        ' does not start server requests.
        If _blnDontInitSubDir Then
            Exit Sub
        End If

        Dim props As FTPProps
        props = TryCast(e.Node.Tag, FTPProps)
        If Not props Is Nothing Then
            Try
                Me.BeginUpdate()
                ' The InitSubDir override ignores the root passed here and uses _tvFTP for FTP
                ' nodes.
                InitSubDir(e.Node, GetRootNode(e.Node), Nothing, False, "", False)
                For Each n As TreeNode In e.Node.Nodes
                    If n.Nodes.Count = 0 Then
                        gStatus = "clsFolderTreeview.clsTVBeroreExpandOverride getting SubDirs for node " & n.Name
                        props = TryCast(n.Tag, FTPProps)
                        If Not props Is Nothing Then
                            ' Children listed earlier keep their entries, because InitFTPSubDir
                            ' marks props as initialized and they are skipped here.
                            If Not props.isInitialized Then
                                InitFTPSubDir(n, GetRootNode(n), False, "", True)
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "clsFolderTreeview.clsTVBeforeExpand")
            Finally
                Me.EndUpdate()
            End Try
        Else
            ' Local folder nodes keep the base class expand behaviour.
            MyBase.clsTVBeforeExpand(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Renames the remote file or folder behind an edited FTP node. The node's Tag and key are
    ''' replaced only after the server rename succeeds; any failure cancels the edit so the label
    ''' reverts.
    ''' </summary>
    Protected Overrides Sub ClsFolderTreeview_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
        If e.Node Is Nothing Then Exit Sub
        If TypeOf e.Node.Tag Is FTPProps Then
            Dim props As FTPProps = CType(e.Node.Tag, FTPProps)
            Dim oldname As String = e.Node.Name

            ' An empty label, or a label equal to the current file part, cancels the edit. A name
            ' ending in "/" (a folder) is always attempted, because for folders GetFile does not
            ' reflect the label being compared.
            If Not String.IsNullOrEmpty(e.Label) AndAlso _
               (props.GetFile <> e.Label OrElse oldname.LastIndexOf("/"c) = oldname.Length - 1) Then

                Try
                    ' The new location keeps the same parent directory as its server part and
                    ' takes the new label as its folder.
                    Dim newFtpProps As FTPProps = props.Clone
                    newFtpProps.ServerUri = New Uri(props.GetDirectory)
                    newFtpProps.Folder = e.Label
                    ' Runs first, so a failing rename throws before the node or the undo list is
                    ' changed.
                    clsFTPWebDav.RenameFile(props, e.Label)
                    ' The node key must follow the new URI, because other code finds nodes with
                    ' Nodes.Find on the full URI.
                    e.Node.Tag = newFtpProps
                    e.Node.Name = newFtpProps.FullUri.ToString
                    ' The clone is taken before props.Folder is changed two lines below, so the
                    ' undo entry keeps the old location.
                    AddToUndo(props.Clone, newFtpProps, GetLang("Rename", "Umbenennen", Me), clsUndo.EnumActionType.Rename, Nothing, "", Nothing, False, Nothing, "")
                    props.Folder = e.Label

                    ' Redo entries recorded under the old node key no longer apply after the
                    ' rename.
                    RemoveFromRedo(oldname)
                Catch ex As Exception
                    ' Cancelling the edit keeps the old label visible, matching the unchanged
                    ' server name.
                    e.CancelEdit = True
                    MsgBox(ex.Message)
                End Try

            Else
                ' Nothing to rename, so the label edit is discarded.
                e.CancelEdit = True
            End If
        Else
            MyBase.ClsFolderTreeview_AfterLabelEdit(sender, e)
        End If
    End Sub


    ''' <summary>
    ''' Allows move and copy while FTP items are dragged over the tree; the base handler still runs
    ''' afterwards for highlighting and scrolling.
    ''' </summary>
    Protected Overrides Sub clsTVDragOver(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If e.Data.GetDataPresent(GetType(FTPProps)) Then
            ' Both effects are offered because the real choice is made later from the copy/move
            ' popup menu in clsTVDragDrop.
            e.Effect = DragDropEffects.Move Or DragDropEffects.Copy
        End If
        MyBase.clsTVDragOver(sender, e)
    End Sub

    ''' <summary>
    ''' Handles drops onto the tree in four ways. Local or URI file lists dropped on an FTP folder
    ''' are uploaded or copied there. Tree-dragged FTP items are downloaded to a local folder or
    ''' copied or moved between FTP folders. A bitmap dropped on an FTP folder is uploaded as a new
    ''' image. Any other drop is left to the base class. Each case shows the copy/move popup and
    ''' waits for the user's choice first.
    ''' </summary>
    Protected Overrides Sub clsTVDragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs)
        gStatus = ClassName & ".clsTVDragDrop Start"
        Try
            ' Drag coordinates are in screen pixels, so they are converted to client coordinates
            ' before hit testing.
            Dim objNodeTarget As TreeNode = HitTest(PointToClient(New Point(e.X, e.Y))).Node
            ' Nothing when the drop misses every node or lands on a local folder node.
            Dim oFtpProps As FTPProps = If(objNodeTarget Is Nothing, Nothing, TryCast(objNodeTarget.Tag, FTPProps))
            ' The FTP path is taken when either the target or the dragged data is FTP; plain
            ' local-to-local drops fall through to the base class at the end.
            If Not oFtpProps Is Nothing OrElse e.Data.GetDataPresent(GetType(FTPProps)) Then
                Dim dtStart As Double = DateAndTime.Timer
                Dim blnNodeDropped As Boolean = False
                ' Stops the automatic scrolling started while dragging near the edges.
                m_iScrollDir = 0
                TimerTVScroll.Enabled = False
                If objNodeTarget IsNot Nothing Then
                    gStatus = ClassName & ".clsTVDragDrop GetDataPresent"
                    ' Files dropped from Explorer or from the list view onto an FTP folder.
                    If e.Data.GetDataPresent(DataFormats.FileDrop, True) AndAlso Not oFtpProps Is Nothing Then
                        ' Files are being dragged and dropped
                        Dim objFiles As String() = CType(e.Data.GetData(DataFormats.FileDrop, True), String())
                        If objFiles.Length > 0 Then
                            Dim strName As String = objNodeTarget.Name
                            CopyMove = ClsGlobal.enumCopyMove.None
                            ' Shows the copy/move menu at the drop point. Its handlers are
                            ' expected to set CopyMove, which the following loop polls.
                            cmnuCopyMove.Show(Me, PointToClient(New Point(e.X, e.Y)))
                            ' DoEvents keeps the menu responsive while waiting. The wait ends on a
                            ' choice, on application shutdown (which leaves the sub), or after 10
                            ' seconds measured from dtStart. A timeout leaves CopyMove at None,
                            ' which makes the drop a no-op.
                            While CopyMove = ClsGlobal.enumCopyMove.None
                                DoEvents(0)
                                If ClsGlobal.gShutdown Then
                                    Exit Sub
                                End If
                                ' DateAndTime.Timer counts seconds since midnight, so the
                                ' difference is a count of elapsed seconds.
                                If DateAndTime.Timer - dtStart > 10 Then
                                    Exit While
                                End If
                            End While
                            ' Any result other than Copy or Move reports DragDropEffects.None back
                            ' to the drag source.
                            Select Case CopyMove
                                Case ClsGlobal.enumCopyMove.Copy
                                    gStatusProgressbar.Value = 0
                                    ' Each dropped entry is matched first against the list view's
                                    ' items by its path. Entries not found there are handled by
                                    ' URI scheme: file URIs are uploaded, while ftp, http and
                                    ' https URIs are copied server to server.
                                    For Each sDir As String In objFiles
                                        gStatusProgressbar.Visible = True
                                        gStatusProgressbar.Maximum = objFiles.Length
                                        gStatusProgressbar.Value += 1
                                        Dim Uri As New Uri(sDir)
                                        Dim lvItm As clsPictureFTPListview.FTPLVItem
                                        ' In virtual mode the list view keeps its items in myCache
                                        ' rather than in Items, so lookups must go there.
                                        If lvFTP.VirtualMode Then
                                            lvItm = TryCast(lvFTP.myCache(sDir), clsPictureFTPListview.FTPLVItem)
                                        Else
                                            lvItm = TryCast(lvFTP.Items(sDir), clsPictureFTPListview.FTPLVItem)
                                        End If
                                        ' The entry is a list view item, so its own FTPProps
                                        ' already describe the source.
                                        If Not lvItm Is Nothing Then
                                            Dim newFtpProps As FTPProps = oFtpProps.Clone
                                            lvFTP.Copy(lvItm.FTPProps, newFtpProps, True, Nothing, False, False)
                                        ElseIf Uri.Scheme = System.Uri.UriSchemeFile Then
                                            Me.Cursor = Cursors.WaitCursor
                                            lvFTP.UploadFile(sDir, oFtpProps.ServerUri, oFtpProps.Folder, oFtpProps.Credentials, oFtpProps.Passive, True, False)
                                            Me.Cursor = Cursors.Default
                                        ElseIf Uri.Scheme = System.Uri.UriSchemeFtp OrElse _
                                               Uri.Scheme = System.Uri.UriSchemeHttp OrElse _
                                               Uri.Scheme = System.Uri.UriSchemeHttps Then
                                            ' Remote URIs start from a clone of the list view's
                                            ' current props so credentials and other settings
                                            ' carry over, then LoadUri points the clone at the
                                            ' dropped URI.
                                            Dim d As FTPProps = _lvFTP.FTPProps.Clone
                                            d.LoadUri(Uri)
                                            lvFTP.Copy(d, oFtpProps.Clone, True, Nothing, False, False)
                                        End If
                                        blnNodeDropped = True

                                    Next
                                    gStatusProgressbar.Visible = False
                                ' Move does the same transfers as Copy, but list view and remote
                                ' sources use Move, and local sources are deleted after upload
                                ' once the user confirms.
                                Case ClsGlobal.enumCopyMove.Move
                                    For Each sDir As String In objFiles
                                        Dim Uri As New Uri(sDir)
                                        Dim lvItm As clsPictureFTPListview.FTPLVItem
                                        If lvFTP.VirtualMode Then
                                            lvItm = TryCast(lvFTP.myCache(sDir), clsPictureFTPListview.FTPLVItem)
                                        Else
                                            lvItm = TryCast(lvFTP.Items(sDir), clsPictureFTPListview.FTPLVItem)
                                        End If
                                        If Not lvItm Is Nothing Then
                                            Dim newFtpProps As FTPProps = oFtpProps.Clone
                                            lvFTP.Move(lvItm.FTPProps, newFtpProps, True, Nothing, False, False)
                                        ElseIf Uri.Scheme = System.Uri.UriSchemeFile Then
                                            lvFTP.UploadFile(sDir, oFtpProps.ServerUri, oFtpProps.Folder, oFtpProps.Credentials, oFtpProps.Passive, True, False)
                                            ' Declared inside the loop, so the answer starts fresh
                                            ' for each dropped entry.
                                            Dim ans As dlgYesNoAlways.enumYesNoAlways
                                            If ans <> dlgYesNoAlways.enumYesNoAlways.YesToAll AndAlso ans <> dlgYesNoAlways.enumYesNoAlways.NoToAll Then
                                                Using w As New dlgYesNoAlways
                                                    ans = w.Alert(String.Format(GetLang("ReallyDelete", "Möchten Sie wirklich die Datei {0} löschen?", Me), sDir))
                                                End Using
                                            End If
                                            If ans = dlgYesNoAlways.enumYesNoAlways.YesToAll OrElse ans = dlgYesNoAlways.enumYesNoAlways.YesToOne Then
                                                Try
                                                    ' File.Exists is False for directories, which sends
                                                    ' folders to Directory.Delete with recursion.
                                                    If File.Exists(sDir) Then
                                                        File.Delete(sDir)
                                                    Else
                                                        Directory.Delete(sDir, True)
                                                    End If
                                                Catch ex As Exception
                                                    MsgBox(ex.Message)
                                                End Try
                                            End If
                                        ElseIf Uri.Scheme = System.Uri.UriSchemeFtp OrElse _
                                               Uri.Scheme = System.Uri.UriSchemeHttp OrElse _
                                               Uri.Scheme = System.Uri.UriSchemeHttps Then
                                            ' Remote sources are moved server to server after
                                            ' LoadUri points the cloned props at the dropped URI.
                                            Dim d As FTPProps = _lvFTP.FTPProps.Clone
                                            d.LoadUri(Uri)
                                            lvFTP.Move(d, oFtpProps.Clone, True, Nothing, False, False)
                                        End If
                                    Next
                                ' No choice made or the wait timed out.
                                Case Else
                                    e.Effect = DragDropEffects.None
                            End Select
                        End If
                    ElseIf e.Data.GetDataPresent(GetType(FTPProps)) Then
                        ' FTP items dropped on a local folder node: they are downloaded into the
                        ' node's path by InsertDataObject.
                        If oFtpProps Is Nothing Then
                            Dim strName As String = objNodeTarget.Name
                            CopyMove = ClsGlobal.enumCopyMove.None
                            cmnuCopyMove.Show(Me, PointToClient(New Point(e.X, e.Y)))
                            While CopyMove = ClsGlobal.enumCopyMove.None
                                DoEvents(0)
                                If ClsGlobal.gShutdown Then
                                    Exit Sub
                                End If
                                If DateAndTime.Timer - dtStart > 10 Then
                                    Exit While
                                End If
                            End While
                            ' strName is the local target node's key, used as the download folder
                            ' path.
                            InsertDataObject(e.Data, CopyMove, strName)
                            blnNodeDropped = True
                        Else
                            ' FTP items dropped on an FTP folder: copied or moved from server to
                            ' server.
                            Dim DropFTPProps As FTPProps = oFtpProps
                            ' This local list shadows the lvFTP property, which is why transfer
                            ' calls below go through Me.lvFTP. The data was stored as a list by
                            ' clsTVItemDrag.
                            Dim lvFTP As List(Of FTPProps) = DirectCast(e.Data.GetData(GetType(FTPProps)), List(Of FTPProps))
                            CopyMove = ClsGlobal.enumCopyMove.None
                            cmnuCopyMove.Show(Me, PointToClient(New Point(e.X, e.Y)))
                            While CopyMove = ClsGlobal.enumCopyMove.None
                                DoEvents(0)
                                If ClsGlobal.gShutdown Then
                                    Exit Sub
                                End If
                                If DateAndTime.Timer - dtStart > 10 Then
                                    Exit While
                                End If
                            End While
                            ' Declared outside the loop so a YesToAll or NoToAll answer applies to
                            ' all later items.
                            Dim ans As dlgYesNoAlways.enumYesNoAlways = dlgYesNoAlways.enumYesNoAlways.None
                            Select Case CopyMove
                                Case ClsGlobal.enumCopyMove.Copy, ClsGlobal.enumCopyMove.Move
                                    For Each dragFtpProp As FTPProps In lvFTP
                                        ' On Move, each item is moved only after the delete
                                        ' confirmation. NoToAll or NoToOne skips the item, leaving
                                        ' it in place.
                                        If CopyMove = ClsGlobal.enumCopyMove.Move Then

                                            If ans <> dlgYesNoAlways.enumYesNoAlways.YesToAll AndAlso ans <> dlgYesNoAlways.enumYesNoAlways.NoToAll Then
                                                Using w As New dlgYesNoAlways
                                                    ans = w.Alert(String.Format(GetLang("ReallyDelete", "Möchten Sie wirklich die Datei {0} löschen?", Me), dragFtpProp.FullUri.ToString))
                                                End Using
                                            End If
                                            If ans = dlgYesNoAlways.enumYesNoAlways.YesToAll OrElse ans = dlgYesNoAlways.enumYesNoAlways.YesToOne Then
                                                Me.lvFTP.Move(dragFtpProp, DropFTPProps, True, Nothing, False, False)
                                            End If
                                        Else
                                            ' An empty File part means the item is a folder, which
                                            ' needs CopyDir instead of Copy.
                                            If dragFtpProp.File <> "" Then
                                                Me.lvFTP.Copy(dragFtpProp, DropFTPProps, True, Nothing, False, False)
                                            Else
                                                Me.lvFTP.CopyDir(dragFtpProp, DropFTPProps, True, Nothing, False, False)
                                            End If
                                        End If
                                        blnNodeDropped = True
                                    Next
                            End Select

                        End If

                    End If
                    ' File drops onto a local folder node are left to the base class after the FTP
                    ' handling above.
                    If e.Data.GetDataPresent(DataFormats.FileDrop) AndAlso oFtpProps Is Nothing Then
                        MyBase.clsTVDragDrop(sender, e)
                    End If

                    ' Bitmap drops are handled only when no earlier branch dropped anything and
                    ' the target is an FTP folder.
                    If Not blnNodeDropped AndAlso _
                       Not oFtpProps Is Nothing AndAlso _
                       e.Data.GetDataPresent(DataFormats.Bitmap) Then
                        ' Zero-sized or missing images are ignored.
                        Dim imgNew As Image = CType(e.Data.GetData(DataFormats.Bitmap, True), Image)
                        If Not imgNew Is Nothing AndAlso imgNew.Width > 0 AndAlso imgNew.Height > 0 Then
                            Dim strName As String = objNodeTarget.Name

                            CopyMove = ClsGlobal.enumCopyMove.None
                            cmnuCopyMove.Show(Me, PointToClient(New Point(e.X, e.Y)))
                            While CopyMove = ClsGlobal.enumCopyMove.None
                                DoEvents(0)
                                If ClsGlobal.gShutdown Then
                                    Exit Sub
                                End If
                                If DateAndTime.Timer - dtStart > 10 Then
                                    Exit While
                                End If
                            End While

                            ' Works on a clone so the target node's props keep pointing at the
                            ' folder.
                            Dim d As FTPProps = oFtpProps.Clone
                            Select Case CopyMove
                                Case ClsGlobal.enumCopyMove.Copy
                                    ' GetInsertPathFTP yields the file name to use in the target
                                    ' folder, starting from "NewDragedImage.jpg".
                                    d.File = lvFTP.GetInsertPathFTP(oFtpProps, "NewDragedImage.jpg", True, True)
                                    clsFTPWebDav.UploadImage(imgNew, d)
                                    lvFTP.InsertLVItem(d, False, True, False, Nothing, Nothing, False, False)
                                    e.Effect = DragDropEffects.Copy
                                Case ClsGlobal.enumCopyMove.Move
                                    d.File = lvFTP.GetInsertPathFTP(oFtpProps, "NewDragedImage.jpg", True, True)
                                    clsFTPWebDav.UploadImage(imgNew, d)
                                    lvFTP.InsertLVItem(d, False, True, False, Nothing, Nothing, False, False)
                                    ' Move uploads exactly like Copy; only the reported effect
                                    ' differs, so the drag source can remove its copy.
                                    e.Effect = DragDropEffects.Move
                                Case Else
                                    e.Effect = DragDropEffects.None
                            End Select

                        End If
                    End If

                End If

                ' Clears the drop-target highlight left by the drag-over handling.
                If Not _HighlightedNode Is Nothing Then
                    _HighlightedNode.BackColor = Color.White
                End If

            Else
                ' Neither the target nor the data is FTP, so the local tree behaviour applies.
                MyBase.clsTVDragDrop(sender, e)
            End If

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, ClassName & ".clsTVDragDrop")

        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub


    ''' <summary>
    ''' Sends FTP nodes to InitFTPSubDir and all other nodes to the base class. For FTP nodes _tvFTP
    ''' is always used as the root, whatever root the caller passed, and drive is unused.
    ''' </summary>
    Protected Overrides Sub InitSubDir(ByRef n As TreeNode, _
                                       ByRef rootNode As TreeNode, _
                                       Optional ByVal drive As DriveInfo = Nothing, _
                                       Optional ByVal GetAll As Boolean = False, _
                                       Optional ByVal InitDir As String = "", _
                                       Optional ByVal FirstOnly As Boolean = False)
        If n Is Nothing Then Exit Sub
        If Not TypeOf n.Tag Is FTPProps Then
            MyBase.InitSubDir(n, rootNode, drive, GetAll, InitDir, FirstOnly)
        Else
            InitFTPSubDir(n, _tvFTP, GetAll, InitDir, FirstOnly)
        End If
    End Sub

    ''' <summary>
    ''' Builds the base tree, then adds the FTP root and one node per configured server, listing
    ''' each server's first folder level. Afterwards it selects the node restored from _InitialDir
    ''' or falls back to the desktop node. Event raising is suppressed during the load and restored
    ''' to the caller's setting at the end.
    ''' </summary>
    Public Overrides Sub LoadTree()
        gStatus = ClassName & ".LoadTree Start"
        ' Saved so the Finally block can restore the caller's setting after the load forces
        ' suppression.
        Dim blnDontRaiseEvents As Boolean = _blnDontRaiseEvents
        Dim LastGot As Long = Now.Ticks
        Dim dtThis As New TimeSpan
        Try
            Me.BeginUpdate()
            _blnDontRaiseEvents = True
            ' The base load may change the suppression flag, so it is set again right after.
            MyBase.LoadTree()
            _blnDontRaiseEvents = True
            gblnDontSelectFocus = True

            Dim strFTPServer As String = "ftp://"
            _tvFTP = _tvDesktop.Nodes.Add("FTP", "FTPWebDav")
            ' The root's Tag is a string, not FTPProps, so handlers that test for FTPProps treat
            ' the root as a non-FTP node.
            _tvFTP.Tag = strFTPServer
            _tvFTP.Name = strFTPServer
            _tvFTP.ImageKey = "INTERNET"
            _tvFTP.SelectedImageKey = "INTERNET"
            ' Each entry in the "FTPServer" section names the settings section that holds one
            ' server's address, user, password and flags.
            Dim arr As String() = EnumSetting("PhotoPrinter", "FTPServer")
            gStatus = ClassName & ".LoadTreeEnumerating Servers"
            If Not arr Is Nothing Then
                For Each ftpserver As String In arr
                    Try
                        ' The entry's value is the section name; NodeMouseClick stores name and
                        ' value as the same string.
                        ftpserver = ClsGlobal.GetSetting("PhotoPrinter", "FTPServer", ftpserver, "", "")
                        Dim address As String = ClsGlobal.GetSetting("PhotoPrinter", ftpserver, "Address", "", "")
                        Dim user As String = ClsGlobal.GetSetting("PhotoPrinter", ftpserver, "UserName", "", "")
                        ' Passwords are stored in the form written by EncryptString; an empty
                        ' stored value decrypts to an empty string.
                        Dim pwd As String = DecryptString(ClsGlobal.GetSetting("PhotoPrinter", ftpserver, "Password", "", ""))
                        Dim passive As Boolean = CBool(ClsGlobal.GetSetting("PhotoPrinter", ftpserver, "Passive", CStr(False), ""))
                        Dim readOnlyOld As Boolean = CBool(ClsGlobal.GetSetting("PhotoPrinter", ftpserver, "ReadOnly", CStr(False), ""))
                        If Not String.IsNullOrEmpty(address) Then
                            ' A trailing slash is dropped so that the node key matches addresses
                            ' stored without one.
                            If address.Substring(address.Length - 1, 1) = "/" Then
                                address = address.Substring(0, address.Length - 1)
                            End If
                            ' The node key keeps any "_number" suffix, so several logins to the
                            ' same server get separate nodes.
                            Dim nServer As TreeNode = _tvFTP.Nodes.Add(address, address)
                            Dim strAddressOrg As String
                            If address.IndexOf("_number") <> -1 Then
                                strAddressOrg = address.Substring(0, address.IndexOf("_number") - 1)
                            Else
                                strAddressOrg = address
                            End If
                            ' The props carry the credentials used for every request made below
                            ' this server node.
                            Dim props As New FTPProps(New Uri(strAddressOrg), "", "", New NetworkCredential(user, pwd), passive, readOnlyOld, Nothing)
                            nServer.Tag = props
                            nServer.Name = address
                            nServer.ImageKey = "INTERNET"
                            nServer.SelectedImageKey = "INTERNET"
                            ' Restores the server selected last time when _InitialDir equals its
                            ' address exactly; deeper folders can be found by InitFTPSubDir
                            ' instead.
                            If String.Equals(address, _InitialDir) Then
                                _SelNode = nServer
                            End If
                            Try
                                ' Keep-alive stays on while the first folder level is listed and
                                ' is switched off in Finally.
                                clsFTPWebDav.KeepAlive = True
                                InitSubDir(nServer, _tvFTP, Nothing, False, "", True)
                            Catch ex As Exception
                                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                                If MessageBox.Show(ex.Message & vbCrLf & _
                                                   String.Format(GetLang("DeaktivateFTP", "Möchten Sie den FTP-Server {0} deaktivieren?", "general"), nServer.Text), _
                                                   "Deactivate", _
                                                   MessageBoxButtons.YesNo, _
                                                   MessageBoxIcon.Error) = DialogResult.Yes Then
                                    ' Answering Yes clears the Tag, so the node stays in the tree
                                    ' but is no longer treated as an FTP node; its settings remain
                                    ' stored.
                                    nServer.Tag = Nothing
                                End If
                            Finally
                                ' The ListDirectory call follows with keep-alive off, as
                                ' InitFTPSubDir does with FileExists.
                                clsFTPWebDav.KeepAlive = False
                                clsFTPWebDav.ListDirectory(props)
                            End Try
                        End If
                    Catch ex As Exception
                        ' A failing server entry is reported, and the loop goes on with the next
                        ' server.
                        gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                        MessageBox.Show(ex.Message, "Loading FTP/WebDav " & ftpserver, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Next ftpserver
                dtThis = New TimeSpan(Now.Ticks - LastGot)
                LastGot = Now.Ticks
            End If

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")

        Finally
            Me.EndUpdate()
            _blnDontRaiseEvents = blnDontRaiseEvents
            gblnDontSelectFocus = False
            Me.Cursor = Cursors.Default

        End Try


        ' _SelNode may also have been set by InitFTPSubDir when a listed folder matched
        ' _InitialDir exactly.
        If Not _SelNode Is Nothing Then
            If TypeOf _SelNode.Tag Is FTPProps Then
                gStatus = ClassName & ".LoadTree SelNode selected: " & _SelNode.Name

                Try
                    ' Expansion triggered by EnsureVisible skips listing only while events are
                    ' suppressed; otherwise the nodes on the path are listed as they open.
                    If _blnDontRaiseEvents Then
                        _blnDontInitSubDir = True
                    End If
                    _SelNode.EnsureVisible()
                Finally
                    _blnDontInitSubDir = False
                End Try

                ' Selecting here passes through ClsFolderTreeview_BeforeSelect, which does nothing
                ' more for _SelNode itself.
                Me.SelectedNode = _SelNode

                ' The event is raised here because BeforeSelect skips the node that is already
                ' _SelNode.
                If Not _blnDontRaiseEvents Then
                    RaiseEvent FTPFolderSelected(_SelNode, New FTPFolderSelectedEventArgs(CType(_SelNode.Tag, FTPProps)))
                End If
            End If

        Else
            ' No restored selection, so the desktop node is selected.
            gStatus = ClassName & ".LoadTree Selnode is nothing!"
            Me.SelectedNode = _tvDesktop
        End If

    End Sub


    ''' <summary>
    ''' Clicking the FTP root opens the login dialog and adds a new server. The server's settings
    ''' are saved under a unique "Server..." section, and its node is then created or reused and
    ''' listed. Other FTP nodes react only to right clicks (passed to the base class); non-FTP nodes
    ''' always go to the base class.
    ''' </summary>
    Protected Overrides Sub ClsFolderTreeview_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        gStatus = ClassName & ".ClsFolderTreeview_NodeMouseClick STart"
        If e.Node Is _tvFTP Then
            Dim blnAddAccess As Boolean = False
            Dim Uri As Uri = Nothing
            Dim strFTPServer As String = "ftp://"
            Dim props As New FTPProps

            ' The dialog opens when the root has no servers, or when it is expanded and this click
            ' did not just expand it. For example, clicking the root's expander sets
            ' _lastExpandedNode in BeforeExpand first, so that click opens no dialog.
            If e.Node.Nodes.Count = 0 OrElse (_lastExpandedNode IsNot e.Node AndAlso e.Node.IsExpanded) Then
                Using dlg As New frmLogonFTP()
                    blnAddAccess = dlg.Login(props) = DialogResult.OK
                    If blnAddAccess Then
                        strFTPServer = props.FullUri.Scheme & System.Uri.SchemeDelimiter
                    End If
                End Using
                If blnAddAccess Then
                    Dim strServerAddressClean As String = props.ServerUri.ToString.Replace(strFTPServer, "").Replace("/", "")
                    strFTPServer = props.FullUri.ToString
                    strServerAddressClean = "Server" & strServerAddressClean
                    Dim TmpStrServerAddressClean As String = strServerAddressClean
                    Dim x As Integer = 2
                    ' Looks for the first unused section name. If "Servermyhost" is taken and
                    ' "Servermyhost_number2" is free, the loop runs once and leaves x at 3.
                    While ClsGlobal.GetSetting("PhotoPrinter", strServerAddressClean, "Address", "", "") <> ""
                        strServerAddressClean = TmpStrServerAddressClean & "_number" & x
                        x += 1
                    End While
                    ' x above 2 means a suffix was needed; the suffix used is x - 1, so the
                    ' address becomes "..._number2" to match its section.
                    If x > 2 Then
                        strFTPServer = strFTPServer & "_number" & x - 1
                    End If
                    If strServerAddressClean <> "" Then
                        ClsGlobal.SaveSetting("PhotoPrinter", strServerAddressClean, "Address", strFTPServer)
                        ClsGlobal.SaveSetting("PhotoPrinter", strServerAddressClean, "UserName", props.Credentials.UserName)
                        ClsGlobal.SaveSetting("PhotoPrinter", strServerAddressClean, "Password", EncryptString(props.Credentials.Password))
                        ClsGlobal.SaveSetting("PhotoPrinter", strServerAddressClean, "Passive", CStr(props.Passive))
                        ClsGlobal.SaveSetting("PhotoPrinter", strServerAddressClean, "ReadOnly", CStr(props.ReadOnly))
                        ' The index entry uses the section name as both key and value; LoadTree
                        ' enumerates these entries.
                        ClsGlobal.SaveSetting("PhotoPrinter", "FTPServer", strServerAddressClean, strServerAddressClean)
                        Dim Node As TreeNode
                        Try
                            ' Reuses an existing node with this key; the catch and the Nothing
                            ' check both fall back to adding a new node.
                            Node = _tvFTP.Nodes(strFTPServer)
                        Catch ex As Exception
                            Node = _tvFTP.Nodes.Add(strFTPServer, strFTPServer)
                        End Try
                        If Node Is Nothing Then Node = _tvFTP.Nodes.Add(strFTPServer, strFTPServer)
                        Node.Tag = props
                        Node.Name = strFTPServer
                        Node.ImageKey = "INTERNET"
                        Node.SelectedImageKey = "INTERNET"
                        ' Lists only the first folder level so the new server shows an expand
                        ' marker.
                        InitSubDir(Node, e.Node, , , , True)
                        Node.EnsureVisible()
                    End If
                End If
            End If

        Else
            If Not TypeOf e.Node.Tag Is FTPProps Then
                MyBase.ClsFolderTreeview_NodeMouseClick(sender, e)

            ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                ' Right clicks on FTP nodes go to the base class; left clicks select through
                ' BeforeSelect instead.
                MyBase.ClsFolderTreeview_NodeMouseClick(sender, e)
            End If
        End If
        ' Cleared on every click so an older expansion cannot affect the next click.
        _lastExpandedNode = Nothing
    End Sub

    ''' <summary>
    ''' Builds FTPProps for a URI from the stored settings of its server, with the file information
    ''' loaded. Returns Nothing when no address is stored for the host.
    ''' </summary>
    Public Function GetFtPProps(ByVal Uri As Uri) As FTPProps
        Dim strServeraddress As String = Uri.Host
        ' The lookup key is the host with dots replaced by underscores. For example, host
        ' "my.host" gives "Servermy_host".
        strServeraddress = "Server" & strServeraddress.Replace(".", "_")
        ' The index entry's value gives the real section name; an unknown key yields an empty name
        ' and so an empty address.
        strServeraddress = ClsGlobal.GetSetting("PhotoPrinter", "FTPServer", strServeraddress, "", "")
        Dim address As String = ClsGlobal.GetSetting("PhotoPrinter", strServeraddress, "Address", "", "")
        Dim user As String = ClsGlobal.GetSetting("PhotoPrinter", strServeraddress, "UserName", "", "")
        Dim pwd As String = DecryptString(ClsGlobal.GetSetting("PhotoPrinter", strServeraddress, "Password", "", ""))
        Dim passive As Boolean = CBool(ClsGlobal.GetSetting("PhotoPrinter", strServeraddress, "Passive", CStr(False), ""))
        Dim readOnlyOld As Boolean = CBool(ClsGlobal.GetSetting("PhotoPrinter", strServeraddress, "ReadOnly", CStr(False), ""))
        ' An empty address means the server is not configured, so the function returns Nothing.
        If Not String.IsNullOrEmpty(address) Then
            If address.Substring(address.Length - 1, 1) = "/" Then
                address = address.Substring(0, address.Length - 1)
            End If
            ' Parses the URI only to split it into file and directory parts; no credentials are
            ' needed for that.
            Dim uriProps As New FTPProps(Uri, "", "", Nothing, False, False, Nothing)
            ' The result uses the stored server address and credentials, with the URI's directory
            ' path as folder and its file name as file.
            Dim ftpDirProps As New FTPProps(New Uri(address), _
                                            uriProps.GetFile, _
                                            (New Uri(uriProps.GetDirectory)).LocalPath, _
                                            New NetworkCredential(user, pwd), _
                                            passive, _
                                            readOnlyOld, _
                                            Nothing)

            'Now get File informations

            ftpDirProps.extFileInfo = clsFTPWebDav.FileExistsExt(ftpDirProps, "")
            Return ftpDirProps
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' For FTP nodes, records the node as the new _InitialDir and raises FTPFolderSelected. A
    ''' handler's Cancel blocks the selection; otherwise _SelNode becomes the node. The context menu
    ''' state is refreshed in both cases. Non-FTP nodes go to the base class, and nothing happens
    ''' while events are suppressed.
    ''' </summary>
    Protected Overrides Sub ClsFolderTreeview_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        gStatus = ClassName & "clsFolderTreeview_BeforeSelect Start"
        ' Reselecting the current node does nothing, which also avoids raising the event twice
        ' after LoadTree.
        If Not e.Node Is Nothing AndAlso Not e.Node Is _SelNode Then
            If Not _blnDontRaiseEvents Then
                ' Stops the pending selection timer so it does not select another node after this
                ' one.
                tGotFocusSelect.Stop()
                If TypeOf e.Node.Tag Is FTPProps Then
                    Dim props As FTPProps = CType(e.Node.Tag, FTPProps)
                    ' Remembered so the next LoadTree can restore this folder.
                    _InitialDir = props.FullUri.ToString
                    Dim ee As New FTPFolderSelectedEventArgs(props)
                    RaiseEvent FTPFolderSelected(Me, ee)
                    ' A cancelled selection leaves _SelNode on the previous node.
                    If ee.Cancel Then
                        e.Cancel = True
                    Else
                        _SelNode = e.Node
                    End If
                    ' The event arguments are passed as the menu's CancelEventArgs, because
                    ' TreeViewCancelEventArgs derives from it.
                    CMnuPPFTPFolder_Opening(sender, e)
                Else
                    MyBase.ClsFolderTreeview_BeforeSelect(sender, e)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Refreshes the tree node of the directory that holds the given item, then primes each
    ''' childless, uninitialized child with a first-level listing. Nothing happens unless exactly
    ''' one node has that directory's URI as its key.
    ''' </summary>
    Public Sub InsertFTPDir(ByVal ftpProps As FTPProps)
        Dim strUri As String = ftpProps.GetDirectory
        ' "ftp:/" is the directory of a server root, which has no folder node to refresh.
        If strUri = "ftp:/" Then
            Exit Sub
        End If
        Dim nodes() As TreeNode = Me.Nodes.Find(strUri, True)
        ' No match means the folder is not loaded in the tree. More than one match cannot be
        ' resolved to a single node, so only a log entry is written.
        If nodes.Length = 1 Then
            InitFTPSubDir(nodes(0), _tvFTP, False, "", False)
            For Each SubNode As TreeNode In nodes(0).Nodes
                If SubNode.Nodes.Count = 0 Then
                    gStatus = ClassName & ".InsertFTPDir getting SubDirs for node " & SubNode.Name
                    ' Every child of an FTP folder node carries FTPProps, as created by
                    ' InitFTPSubDir.
                    Dim ftpProps2 As FTPProps = DirectCast(SubNode.Tag, FTPProps)
                    If ftpProps2.isInitialized = False Then
                        InitSubDir(SubNode, _tvFTP, , , , True)
                    End If
                End If
            Next
        Else
            gLog.WriteEntry("InsertFTPDir: Multiple or no nodes found!")
            gStatus = "InsertFTPDir: Multiple or no nodes found!"
        End If
    End Sub


    ''' <summary>
    ''' Downloads dragged or copied FTP items into a local folder path and records undo entries. A
    ''' failed file download falls back to saving the list view's in-memory image. On Move, server
    ''' items are deleted afterwards with confirmation, but only when their download succeeded.
    ''' </summary>
    Public Sub InsertDataObject(ByVal Data As IDataObject, ByVal CopyMove As ClsGlobal.enumCopyMove, ByVal path As String)
        ' Tree drags store a List(Of FTPProps); other sources may store a single FTPProps, and the
        ' last copied props are used when both reads give Nothing.
        Dim listFtpProps As List(Of FTPProps) = DirectCast(Data.GetData(GetType(FTPProps)), List(Of FTPProps))
        If listFtpProps Is Nothing Then
            Dim props As FTPProps = DirectCast(Data.GetData(GetType(FTPProps)), FTPProps)
            If props Is Nothing Then
                props = _CopiedFTPProps
            End If
            listFtpProps = New List(Of FTPProps)
            listFtpProps.Add(props)
        End If
        ' Shared across the loop so YesToAll and NoToAll answers are remembered.
        Dim ans As dlgYesNoAlways.enumYesNoAlways = dlgYesNoAlways.enumYesNoAlways.None
        Select Case CopyMove
            Case ClsGlobal.enumCopyMove.Copy, ClsGlobal.enumCopyMove.Move
                For Each dragFtpProp As FTPProps In listFtpProps
                    ' Files are downloaded one by one; an empty File part means a folder, which is
                    ' downloaded as a whole below.
                    If dragFtpProp.File <> "" Then
                        Try
                            clsFTPWebDav.Download(System.IO.Path.Combine(path, dragFtpProp.GetFile), dragFtpProp)
                            AddToUndo(System.IO.Path.Combine(path, dragFtpProp.GetFile), "", GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Create, lvFTP.SelLVItem, lvFTP.SelImagePath, Nothing, False, Nothing, "")
                        Catch ex As Exception
                            Try
                                ' Falls back to the list view item for the same URI, using myCache
                                ' in virtual mode, to reuse an image it already holds.
                                Dim lvItemProps As LVItemProps = _
                                    CType(If(Me.lvFTP.VirtualMode, Me.lvFTP.myCache.Item(dragFtpProp.FullUri.ToString), Me.lvFTP.Items(dragFtpProp.FullUri.ToString)).Tag, LVItemProps)
                                If Not lvItemProps.Img Is Nothing Then
                                    Try
                                        AddToUndo(System.IO.Path.Combine(path, dragFtpProp.GetFile), "", GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Copy, lvFTP.SelLVItem, lvFTP.SelImagePath, Nothing, False, Nothing, "")
                                        lvFTP.InsertLVItem(lvItemProps.Img, False, True, True, Nothing, Nothing, System.IO.Path.Combine(path, dragFtpProp.GetFile), False).EnsureVisible()
                                    Catch ex1 As Exception
                                        ' The undo entry added just before is removed when the
                                        ' image insert fails, then the error goes on to the outer
                                        ' catch.
                                        Undo.RemoveAt(Undo.Count - 1)
                                        Throw ex1
                                    End Try
                                Else
                                    MsgBox(ex.Message)
                                    ' Skipping to the next item also skips the Move deletion
                                    ' below, so a source whose download failed is never deleted.
                                    Continue For
                                End If
                            Catch ex2 As Exception
                                MsgBox(ex2.Message)
                                Continue For
                            End Try
                        End Try
                    Else
                        ' Folders are downloaded as a whole into the target path.
                        clsFTPWebDav.DownloadDirectory(path, dragFtpProp, True)
                        AddToUndo(System.IO.Path.Combine(path, dragFtpProp.GetFile), "", GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Create, lvFTP.SelLVItem, lvFTP.SelImagePath, Nothing, False, Nothing, "")
                    End If
                    ' On Move the server copy is deleted only after confirmation; NoToOne or
                    ' NoToAll keeps it.
                    If CopyMove = ClsGlobal.enumCopyMove.Move Then
                        If ans <> dlgYesNoAlways.enumYesNoAlways.YesToAll AndAlso ans <> dlgYesNoAlways.enumYesNoAlways.NoToAll Then
                            Using w As New dlgYesNoAlways
                                ans = w.Alert(String.Format(GetLang("ReallyDelete", "Möchten Sie wirklich die Datei {0} löschen?", Me), dragFtpProp.FullUri.ToString))
                            End Using
                        End If
                        If ans = dlgYesNoAlways.enumYesNoAlways.YesToAll OrElse ans = dlgYesNoAlways.enumYesNoAlways.YesToOne Then
                            lvFTP.Delete(dragFtpProp, Nothing)
                        End If
                    End If
                Next
        End Select
    End Sub

#Region " Filesystem FTP "

    ''' <summary>
    ''' Lists the server folder behind node n and adds a child node for each subfolder not already
    ''' present. It recurses only along the path to InitDir, or everywhere when GetAll is True. With
    ''' FirstOnly it stops at the first added folder off that path, which is enough to show an
    ''' expand marker. The props are marked initialized whenever the Try block is entered.
    ''' </summary>
    Private Sub InitFTPSubDir(ByRef n As TreeNode, _
                              ByRef rootNode As TreeNode, _
                              Optional ByVal GetAll As Boolean = False, _
                              Optional ByVal InitDir As String = "", _
                              Optional ByVal FirstOnly As Boolean = False)
        Dim FceName As String = ClassName & ".InitFTPSubDir"
        Dim props As FTPProps = Nothing

        If n Is Nothing Then Exit Sub
        gStatus = FceName & " getServerPath"
        ' The caller's keep-alive setting is saved so it is switched off afterwards only if it was
        ' off before.
        Dim KeepAlive As Boolean = clsFTPWebDav.KeepAlive
        props = CType(n.Tag, FTPProps)
        Dim strPath As String = props.FullUri.ToString

        ' Only FTP connections use keep-alive here; WebDav schemes leave the setting unchanged.
        If props.ServerUri.Scheme = System.Uri.UriSchemeFtp Then
            clsFTPWebDav.KeepAlive = True
        End If

        gStatus = FceName & " TestPath " & strPath

        SetStatusLabel(GetLang("Loading", "Lade ", Me) & strPath)

        Dim blnGetSubs As Boolean
        Dim blnSelected As Boolean
        Dim NewDir As TreeNode

        ' These early exits happen before the Try block, so isInitialized stays False for such
        ' nodes.
        If String.IsNullOrEmpty(strPath) Then Exit Sub
        ' With no target given, the selection remembered in _InitialDir guides which folders are
        ' opened.
        If String.IsNullOrEmpty(InitDir) Then
            InitDir = _InitialDir
        End If
        If String.IsNullOrEmpty(InitDir) Then
            InitDir = ""
            gStatus = FceName & " Initdir is empty!"
        End If

        'Exlude Backup Directory
        If RegExBak.IsMatch(strPath) Then Exit Sub

        ' Backup folders matched by RegExBak are skipped, both here for the listed path and for
        ' child folders below.
        gStatus = FceName & " path " & strPath
        Me.Cursor = Cursors.WaitCursor
        Try

            Me.BeginUpdate()

            Dim FolderList As String()
            Try
                gStatus = FceName & " Get Directories"
                ' A failed listing is logged and treated as empty, so the node simply gets no
                ' children.
                FolderList = clsFTPWebDav.ListDirectoryDetails(props)
            Catch ex As Exception
                gStatus = FceName & "" & ex.Message
                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                FolderList = Nothing
            End Try

            If Not FolderList Is Nothing Then
                ' Sorted so child nodes appear in the order of the listing lines.
                Array.Sort(FolderList)
                ' An empty array has upper bound -1, so count is 0 and no children are added.
                Dim count As Integer = FolderList.GetUpperBound(0) + 1
                If Not gStatusProgressbar Is Nothing Then
                    gStatusProgressbar.Value = 0
                    gStatusProgressbar.Maximum = count
                    gStatusProgressbar.Visible = True
                End If
                gStatus = FceName & " Add Directories Count:" & count
                If count > 0 Then

                    For i As Integer = 0 To count - 1
                        ' Each entry is a raw listing line, parsed by ExtFileInfo into name and
                        ' type.
                        Dim Dir As String = FolderList(i)
                        gStatus = FceName & " Browse Dir Dir: " & Dir
                        If Not gStatusProgressbar Is Nothing Then
                            gStatusProgressbar.Maximum = FolderList.GetUpperBound(0) + 1
                            gStatusProgressbar.Value = i + 1
                        End If
                        ' Lines matched by RegExTotal are skipped rather than parsed.
                        If RegExTotal.Match(Dir).Success Then
                            Continue For
                        Else
                            Dim FileDirectoryInfo As New ExtFileInfo(Dir)
                            ' Hidden entries (names starting with "."), files and unknown types
                            ' are not added as nodes. blnSelected True keeps them from ending a
                            ' FirstOnly scan.
                            If FileDirectoryInfo.Name.Substring(0, 1) = "." OrElse _
                                FileDirectoryInfo.FileType = ExtFileInfo.ExtFileType.Files OrElse _
                                FileDirectoryInfo.FileType = ExtFileInfo.ExtFileType.None Then
                                blnGetSubs = True
                                blnSelected = True
                            Else
                                blnGetSubs = False
                                blnSelected = False
                            End If

                            gStatus = FceName & " Add Directory " & Dir
                            Dim sPath As String = props.FullUri.ToString
                            Dim newUri As String = sPath & If(sPath.Substring(sPath.Length - 1) = "/", "", "/") & FileDirectoryInfo.Name
                            ' Entries that resolve back to the node itself or to a backup folder
                            ' are not added.
                            If newUri <> n.Name AndAlso Not RegExBak.IsMatch(newUri) AndAlso Not blnGetSubs Then
                                gStatus = FceName & " Get Subnode " & Dir
                                ' An existing child with this key is reused, so relisting a folder
                                ' does not duplicate nodes.
                                NewDir = n.Nodes.Item(newUri)
                                'New Dir
                                If NewDir Is Nothing Then
                                    gStatus = FceName & " Create Subnode " & newUri

                                    NewDir = n.Nodes.Add(newUri, FileDirectoryInfo.Name)
                                    ' The child's server URI points at the parent folder, and its
                                    ' folder is the entry name. The parsed listing entry is stored
                                    ' as its file information.
                                    NewDir.Tag = New FTPProps(clsFTPWebDav.CreateNewURI(props.ServerUri, If(String.IsNullOrEmpty(props.Folder), "", "/") & props.Folder), "", FileDirectoryInfo.Name, props.Credentials, props.Passive, props.ReadOnly, FileDirectoryInfo)
                                End If
                                ' An exact match, ignoring case, becomes the node to select after
                                ' loading.
                                If String.Equals(newUri, InitDir, StringComparison.InvariantCultureIgnoreCase) Then
                                    _SelNode = NewDir
                                    gStatus = FceName & " SelNode found: " & _SelNode.Name
                                    blnSelected = True
                                ElseIf InitDir.IndexOf(newUri) <> -1 Then
                                    blnSelected = True
                                ElseIf InitDir.IndexOf(n.Name) <> -1 Then
                                    blnSelected = True
                                Else
                                    blnSelected = False
                                End If

                                gStatus = FceName & " GetAll or not " & Dir

                                Try
                                    ' An empty InitDir is replaced by the desktop folder path
                                    ' before the containment test below.
                                    If String.IsNullOrEmpty(InitDir) Then
                                        InitDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                                    End If
                                    ' Recursion follows only the path toward InitDir unless GetAll
                                    ' asks for the whole subtree.
                                    If GetAll OrElse _
                                       InitDir.IndexOf(newUri) <> -1 Then
                                        InitSubDir(NewDir, rootNode, Nothing, GetAll, InitDir, FirstOnly)
                                    End If
                                Catch ex As Exception
                                    clsErrorHandling.HandleError(ex, "")
                                End Try

                            Else
                                ' Skipped entries never end a FirstOnly scan.
                                blnSelected = True
                            End If

                            ' In FirstOnly mode the first real folder that is not on the InitDir
                            ' path ends the listing.
                            If FirstOnly AndAlso Not GetAll AndAlso Not blnSelected Then
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
        Finally
            Me.EndUpdate()
            Me.Cursor = Cursors.Default
            If Not gStatusProgressbar Is Nothing Then
                gStatusProgressbar.Visible = False
            End If
            ' Keep-alive is switched off only if it was off on entry; the FileExists request then
            ' follows with keep-alive off.
            If Not KeepAlive AndAlso props.ServerUri.Scheme = System.Uri.UriSchemeFtp Then
                clsFTPWebDav.KeepAlive = False
                clsFTPWebDav.FileExists(props, "")
            End If
            ' Set even after a failed listing, so clsTVBeforeExpand and InsertFTPDir do not list
            ' this node again.
            props.isInitialized = True
        End Try
    End Sub


#End Region


    ''' <summary>
    ''' Records the node being expanded so the click handler that follows can tell an expand click
    ''' from a plain click.
    ''' </summary>
    Private Sub clsFTPFolderTreeview_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeExpand
        _lastExpandedNode = e.Node
    End Sub

    ''' <summary>
    ''' Asks for a folder name and creates it under the selected FTP folder. Then the node's
    ''' children are reloaded, the folder is added to the list view, and an undo entry is recorded.
    ''' A cancelled or empty input does nothing.
    ''' </summary>
    Public Sub CMnuAddFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles CMnuAddFolder.Click
        ' The selected node is assumed to be an FTP folder, because its Tag is cast to FTPProps.
        Dim strName As String = InputBox(GetLang("NewFolder", "Neuer Ordner", Me))
        Dim props As FTPProps = DirectCast(Me.SelectedNode.Tag, FTPProps)

        ' The first check asks the parent folder whether the name is present.
        If Not String.IsNullOrEmpty(strName) AndAlso clsFTPWebDav.FileExists(props, strName) = False Then
            Try
                ' Props for the new folder itself, used both to check it and for the list item and
                ' undo entry.
                Dim newFTPProps As New FTPProps(props.FullUri, "", strName, props.Credentials, props.Passive, props.ReadOnly, Nothing)
                ' The second check tests the new folder's own location; if it exists, a message is
                ' shown instead.
                If clsFTPWebDav.FileExists(newFTPProps, "") = False Then
                    If clsFTPWebDav.MakeDir(props.FullUri, strName, props.Credentials, props.Passive) Then
                        ' Only the selected node's first level is reloaded, so the new folder
                        ' appears without refreshing deeper levels.
                        InitFTPSubDir(Me.SelectedNode, Nothing, False, "", False)
                        newFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(newFTPProps, "")
                        lvFTP.InsertLVItem(newFTPProps, False, True, False, Nothing, Nothing, False, False)
                        AddToUndo(newFTPProps, Nothing, GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Create, Nothing, Nothing, Nothing, False, Nothing, "")
                    End If
                Else
                    MessageBox.Show(GetLang("DirExists", "Verzeichnis existiert schon!", "general"), "DirExists", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Merges this menu's items into the edit menu, enables Remove Server only for server nodes,
    ''' and enables Paste when the clipboard holds anything cmnuPaste_Click can use.
    ''' </summary>
    Private Sub CMnuPPFTPFolder_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CMnuPPFTPFolder.Opening
        gStatus = ClassName & ".cmnuB_Opening Start"
        ' The previously selected context menu's items are merged before switching to this menu.
        If Not _EditMenu Is Nothing Then
            If SelectedContextMenu IsNot Nothing Then
                gStatus = ClassName & ".cmnuB_Opening InitCMenu"
                InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
            End If
            SelectedContextMenu = CMnuPPFTPFolder
        End If
        ' Only direct children of the FTP root are servers that can be removed from the list.
        If Not Me.SelectedNode Is Nothing AndAlso Me.SelectedNode.Parent Is _tvFTP Then
            cmnuRemoveServer.Enabled = True
            cmnuRemoveServer.Visible = True
        Else
            cmnuRemoveServer.Enabled = False
        End If
        ' Matches the sources cmnuPaste_Click handles: FTP props, list item collections, file
        ' lists and images.
        If Clipboard.GetDataObject.GetDataPresent(GetType(FTPProps)) OrElse _
            Clipboard.ContainsData(GetType(clsPictureFTPListview.clsColFTPLVItems).ToString) OrElse _
            Clipboard.ContainsFileDropList OrElse _
            Clipboard.ContainsImage Then
            cmnuPaste.Enabled = True

        Else
            cmnuPaste.Enabled = False
        End If
        gStatus = ClassName & ".cmnuB_Opening Finished"
    End Sub

    ''' <summary>
    ''' For server nodes, reopens the login dialog with the node's props and saves any confirmed
    ''' changes under the section derived from the server URI. Unlike NodeMouseClick, no "_number"
    ''' suffix is searched for. The node key is then shown for every node.
    ''' </summary>
    Private Sub cmnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuProperties.Click
        ' Other nodes skip the dialog and only show their key.
        If Me.SelectedNode.Parent Is _tvFTP Then
            Dim blnAddAccess As Boolean = False
            Dim props As FTPProps = CType(Me.SelectedNode.Tag, FTPProps)
            Dim strFTPServer As String = "ftp://"
            Using dlg As New frmLogonFTP()
                ' The dialog works on the node's own props object, so confirmed changes also apply
                ' to the node.
                blnAddAccess = dlg.Login(props) = DialogResult.OK
            End Using
            If blnAddAccess Then
                strFTPServer = props.FullUri.Scheme & System.Uri.SchemeDelimiter
                Dim strServerAddressClean As String = props.ServerUri.ToString.Replace(strFTPServer, "").Replace("/", "")
                strFTPServer = props.FullUri.ToString
                strServerAddressClean = "Server" & strServerAddressClean
                ClsGlobal.SaveSetting("PhotoPrinter", strServerAddressClean, "Address", strFTPServer)
                ClsGlobal.SaveSetting("PhotoPrinter", strServerAddressClean, "UserName", props.Credentials.UserName)
                ClsGlobal.SaveSetting("PhotoPrinter", strServerAddressClean, "Password", EncryptString(props.Credentials.Password))
                ClsGlobal.SaveSetting("PhotoPrinter", strServerAddressClean, "Passive", CStr(props.Passive))
                ClsGlobal.SaveSetting("PhotoPrinter", strServerAddressClean, "ReadOnly", CStr(props.ReadOnly))
                ClsGlobal.SaveSetting("PhotoPrinter", "FTPServer", strServerAddressClean, strServerAddressClean)
            End If
        End If
        ' Shown for every node, whether or not the dialog was opened.
        MsgBox(Me.SelectedNode.Name)
    End Sub

    ''' <summary>
    ''' Encrypts a password for the settings store with RC2, using a key and IV built from fixed
    ''' ASCII literals, and returns Base64 text. DecryptString reverses it with the same key and IV.
    ''' </summary>
    Private Function EncryptString(ByVal s As String) As String
        Dim key() As Byte
        Dim IV() As Byte
        Dim encrypted() As Byte
        Dim mstream As MemoryStream
        Dim cStream As CryptoStream
        Dim alg As RC2CryptoServiceProvider = New RC2CryptoServiceProvider()
        Dim enc As ICryptoTransform

        ' Writes the effective key size to the console only.
        Console.WriteLine("Effective key size is {0} bits.", alg.EffectiveKeySize)

        ' Create a key and Initialization Vector.
        key = ASCIIEncoding.ASCII.GetBytes("RC2_KEY_PLACEHLD")
        ' The key and IV are the ASCII bytes of fixed literals, shared with DecryptString so that
        ' stored values can be read back.
        IV = ASCIIEncoding.ASCII.GetBytes("IV_PLACE")

        ' Assign the key and the IV.
        alg.Key = key
        ' CreateEncryptor below also receives the key and IV explicitly.
        alg.IV = IV

        ' Create an encryptor and an in-memory stream for encrypted bytes.
        enc = alg.CreateEncryptor(key, IV)
        ' Collects the encrypted bytes written through the CryptoStream.
        mstream = New MemoryStream

        ' Create a CryptoStream to perform the encryption.
        cStream = New CryptoStream(mstream, enc, CryptoStreamMode.Write)

        ' Encrypt source bytes and write to the CryptoStream.
        Dim bytesToEncrypt() As Byte = Encoding.GetEncoding("iso-8859-1").GetBytes(s)
        ' The text is encoded as ISO-8859-1, one byte per character; characters outside that range
        ' become "?" under the encoding's default fallback.
        cStream.Write(bytesToEncrypt, 0, bytesToEncrypt.Length)
        ' Writes the padded final block; without it the last partial block would be missing from
        ' the stream.
        cStream.FlushFinalBlock()

        ' Get the encrypted bytes from the MemoryStream.
        encrypted = Nothing
        encrypted = mstream.ToArray()
        ' Base64 keeps the binary ciphertext storable as settings text.
        Return System.Convert.ToBase64String(encrypted)
    End Function

    ''' <summary>
    ''' Decrypts a value written by EncryptString. An empty or missing setting returns an empty
    ''' string without decrypting.
    ''' </summary>
    Private Function DecryptString(ByVal s As String) As String
        ' Settings default to an empty string, which is returned unchanged as the password.
        If String.IsNullOrEmpty(s) Then
            Return ""
        End If
        ' Now, decrypt the bytes.
        Dim decAlg As RC2CryptoServiceProvider = New RC2CryptoServiceProvider()
        Dim dec As ICryptoTransform
        Dim key() As Byte
        Dim IV() As Byte
        Dim mStream As MemoryStream
        Dim cStream As CryptoStream
        Console.WriteLine("Effective key size is {0} bits.", decAlg.EffectiveKeySize)

        ' Create the decryption key.
        key = ASCIIEncoding.ASCII.GetBytes("RC2_KEY_PLACEHLD")
        ' Must match the key and IV bytes used by EncryptString, or decryption fails.
        IV = ASCIIEncoding.ASCII.GetBytes("IV_PLACE")

        ' Set the key and IV that the algorithm will use.
        decAlg.Key = key
        decAlg.IV = IV

        ' Create an in-memory output stream, and a decrytor based
        ' on the key and IV.
        dec = decAlg.CreateDecryptor(key, IV)
        ' The stored Base64 text is turned back into ciphertext bytes for the read stream.
        mStream = New MemoryStream(System.Convert.FromBase64String(s))

        ' Create the CryptoStream.
        cStream = New CryptoStream(mStream, dec, CryptoStreamMode.Read)

        ' Declare a string to hold the decrypted text.
        Dim sb As New Text.StringBuilder
        ' Reads the decrypted bytes one at a time until ReadByte returns -1 at the end of the
        ' stream.
        Dim intTmp As Integer = 0
        Do
            intTmp = cStream.ReadByte
            If intTmp <> -1 Then
                ' Each byte becomes the character with the same code, which inverts the ISO-8859-1
                ' encoding. For example, byte 0xE4 gives U+00E4.
                sb.Append(ChrW(intTmp))
            End If
        Loop Until intTmp = -1
        Return sb.ToString
    End Function

    ''' <summary>
    ''' After confirmation, deletes the selected FTP folder through the list view; the selected
    ''' node's Tag is assumed to be FTPProps.
    ''' </summary>
    Private Sub cMnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cMnuDelete.Click
        Dim props As FTPProps = DirectCast(Me.SelectedNode.Tag, FTPProps)
        If MessageBox.Show(String.Format(GetLang("ReallyDeleteFTPDir", _
                                                 "Möchten Sie wirklich das Verzeichnis {0} löschen", "general"), _
                                         props.FullUri.ToString), _
                           "Delete", _
                           MessageBoxButtons.YesNo, _
                           MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            lvFTP.Delete(props, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, removes the selected server's settings section and its index entry, then
    ''' removes its node. The remote data is left untouched.
    ''' </summary>
    Private Sub cmnuRemoveServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuRemoveServer.Click
        If MessageBox.Show(String.Format(GetLang("ReallyDeleteFTP", _
                                                 "Möchten Sie wirklich den Server {0} aus der Liste löschen?", "general"), _
                                         Me.SelectedNode.Text), _
                           "Remove", _
                           MessageBoxButtons.YesNo, _
                           MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            Dim Key As String = Me.SelectedNode.Name.Replace("ftp://", "").Replace("http://", "").Replace("https://", "").Replace("/", "")
            ClsGlobal.DeleteSetting("PhotoPrinter", "Server" & Key, "")
            ' The index entry's key passes through clsXML.CreateXMLKey, while the section name
            ' above does not.
            ClsGlobal.DeleteSetting("PhotoPrinter", "FTPServer", "Server" & clsXML.CreateXMLKey(Key))
            Me.SelectedNode.Remove()
        End If
    End Sub

    ''' <summary>
    ''' Pastes the clipboard into the selected FTP folder. List view item collections are copied or
    ''' moved item by item, tree folders use CopyDir or MoveDir, local file lists are uploaded, and
    ''' bitmaps become a new image file. The first matching source in that order wins, except that a
    ''' file list takes over from item collections.
    ''' </summary>
    Private Sub cmnuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuPaste.Click
        Dim listFTPLVItem As clsPictureFTPListview.clsColFTPLVItems
        Dim blnPasted As Boolean
        Dim ftpPropsTarget As FTPProps = DirectCast(Me.SelectedNode.Tag, FTPProps)
        ' Item collections come from the list view; when reading one gives Nothing, the list
        ' view's own colCopy is used.
        If Clipboard.GetDataObject.GetDataPresent(GetType(clsPictureFTPListview.clsColFTPLVItems)) Then
            listFTPLVItem = DirectCast(Clipboard.GetDataObject.GetData(GetType(clsPictureFTPListview.clsColFTPLVItems)), clsPictureFTPListview.clsColFTPLVItems)
            If listFTPLVItem Is Nothing Then
                gStatus = ClassName & ".CMnuPaste_Click Clipboard empty!"
                listFTPLVItem = lvFTP.colCopy
            End If
        ElseIf Clipboard.GetDataObject.GetDataPresent(GetType(FTPProps)) Then
            ' A folder copied or cut in this tree; _CopiedFTPProps is the fallback when the
            ' clipboard read gives Nothing.
            Dim ftpPropsSource As FTPProps = DirectCast(Clipboard.GetDataObject.GetData(GetType(FTPProps)), FTPProps)
            If ftpPropsSource Is Nothing Then
                ftpPropsSource = _CopiedFTPProps
            End If
            If Not ftpPropsSource Is Nothing Then
                ' A cut is pasted once as a move; the flag is cleared so the next paste of the
                ' same props copies.
                If _blnCut Then
                    lvFTP.MoveDir(ftpPropsSource, ftpPropsTarget, True, Nothing, False, False)
                    _blnCut = False
                Else
                    lvFTP.CopyDir(ftpPropsSource, ftpPropsTarget, True, Nothing, False, False)
                End If
            End If
            ' Prevents the item loop below from running for a folder paste.
            listFTPLVItem = Nothing
        Else
            gStatus = ClassName & ".CMnuPaste_Click Clipboard does not contain data Object!"
            ' With no FTP data on the clipboard, the list view's last copied items are used.
            listFTPLVItem = lvFTP.colCopy
        End If

        'Lade Pics von einer FTP-Seite herunter
        If Not Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) AndAlso Not listFTPLVItem Is Nothing Then
            ' Item transfers run only when the clipboard holds no file list, which is handled in
            ' the next branch instead.
            Try
                For Each ftpItm As clsPictureFTPListview.FTPLVItem In listFTPLVItem

                    ' Builds the item's source folder URI to compare it with the target folder.
                    Dim srcUri As Uri = clsFTPWebDav.CreateNewURI(ftpItm.FTPProps.ServerUri, "/" & ftpItm.FTPProps.Folder)
                    ' Pasting into the folder the items came from is refused, and the whole paste
                    ' stops at the first such item.
                    If srcUri <> ftpPropsTarget.FullUri Then
                        ' The collection's own cut flag decides between move and copy for all of
                        ' its items.
                        If listFTPLVItem.blnCut Then
                            lvFTP.Move(ftpItm.FTPProps, ftpPropsTarget, True, Nothing, False, False)
                        Else
                            lvFTP.Copy(ftpItm.FTPProps, ftpPropsTarget, True, Nothing, False, False)
                        End If
                    Else
                        MsgBox(GetLang("CantPasteFTPLVItemInSAMEFolder", _
                                       "Die Daten können nicht nochmals in denselben Ordner eingefügt werden!", Me))
                        Exit For
                    End If
                Next ftpItm
                ' Refreshes the list view once after all items are transferred.
                lvFTP.OnScrollFinished(False)
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, ClassName & ".CMnuPaste_Click")
            Finally
            End Try

        ElseIf Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) Then
            'Lade dateien von normalem Filesystem
            Dim rgsFiles As Specialized.StringCollection = Clipboard.GetFileDropList
            Dim blncopy As Boolean = If(lvFTP.blnCut AndAlso StringCollectionEquals(rgsFiles, lvFTP.cutFileList), True, False)
            ' An empty file list does nothing.
            If rgsFiles.Count > 0 Then
                Try
                    ' loop over all the files 
                    Dim strFile As String
                    ' Each path is uploaded into the target folder; pressing Escape (gBLNEsc)
                    ' stops after the current file.
                    For Each strFile In rgsFiles
                        lvFTP.UploadFile(strFile, ftpPropsTarget, True, False)
                        blnPasted = True
                        If gBLNEsc Then
                            Exit For
                        End If
                    Next
                    lvFTP.OnScrollFinished(False)
                Catch ex As Exception
                    blnPasted = False
                    clsErrorHandling.HandleError(ex, ClassName & ".CMnuPaste_Click")
                Finally
                End Try
            End If

        ElseIf Not blnPasted AndAlso Clipboard.GetDataObject.GetDataPresent(DataFormats.Bitmap, True) Then
            ' Reset so a leftover popup choice does not carry over; the image paste does not ask
            ' for one.
            CopyMove = ClsGlobal.enumCopyMove.None

            Dim imgNew As Image = CType(Clipboard.GetDataObject.GetData(DataFormats.Bitmap, True), Bitmap)
            ' Missing or zero-sized images are ignored.
            If Not imgNew Is Nothing AndAlso imgNew.Width > 0 AndAlso imgNew.Height > 0 Then
                Dim newProps As FTPProps = ftpPropsTarget.Clone
                ' GetInsertPathFTP yields the file name to use in the target folder, starting from
                ' "PasteImage.jpg".
                newProps.File = lvFTP.GetInsertPathFTP(ftpPropsTarget, "PasteImage.jpg", False, True)
                lvFTP.InsertLVItem(imgNew, newProps, False, True, False, Nothing, Nothing, Nothing, False)
                blnPasted = True
                lvFTP.OnScrollFinished(False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts dragging an FTP node. Its props are wrapped in a one-item list under the FTPProps
    ''' type name, the form that clsTVDragDrop and InsertDataObject read back. Non-FTP nodes use the
    ''' base drag.
    ''' </summary>
    Protected Overrides Sub clsTVItemDrag(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemDragEventArgs)
        gStatus = ClassName & ".clsTVItemDrag Start"
        If e.Item Is Nothing Then Exit Sub
        Dim objNodeSource As TreeNode = CType(e.Item, TreeNode)
        ' Only FTP nodes are wrapped here; the drop side reads this data back as List(Of
        ' FTPProps).
        If TypeOf (objNodeSource.Tag) Is FTPProps Then
            Try
                ' Set the drag node and initiate the DragDrop
                Dim dragProps As FTPProps = CType(objNodeSource.Tag, FTPProps)
                Dim listFtpProps As New List(Of FTPProps)
                listFtpProps.Add(dragProps)

                ' Keyed by the type's full name, so GetDataPresent(GetType(FTPProps)) on the drop
                ' side finds it.
                Dim DragData As New DataObject(GetType(FTPProps).ToString, listFtpProps)
                ' Reset before the drag so the drop handling starts from "not dropped".
                blnDropped = False

                ' DoDragDrop blocks until the drop or cancel, so the cleanup below runs after the
                ' drop handler.
                Dim Effect As DragDropEffects = Me.DoDragDrop(DragData, DragDropEffects.Move Or DragDropEffects.Copy)
                gStatus = ClassName & ".clsTVItemDrag DoDragDrop Effect: " & [Enum].GetName(Effect.GetType, Effect)
                ' Clears the target highlight, which may remain after a cancelled drag.
                If Not _HighlightedNode Is Nothing Then
                    _HighlightedNode.BackColor = Color.White
                End If
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, ClassName & ".clsTVItemDrag")
            End Try
        Else
            MyBase.clsTVItemDrag(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Handles both Cut and Copy. The node's props go on the clipboard and are also kept in
    ''' _CopiedFTPProps for cmnuPaste_Click and InsertDataObject, and the sender sets the cut flag.
    ''' </summary>
    Private Sub cmnuCopy_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCut.Click, cmnuCopy.Click
        ' The selected node's Tag is assumed to be FTPProps.
        Clipboard.SetDataObject(CType(Me.SelectedNode.Tag, FTPProps))
        ' Kept as a fallback for when the clipboard read gives Nothing.
        _CopiedFTPProps = CType(Me.SelectedNode.Tag, FTPProps)
        cmnuPaste.Enabled = True
        ' The shared handler tells Cut from Copy by the sender, and the flag decides move versus
        ' copy on the next folder paste.
        If sender Is cmnuCut Then
            _blnCut = True
        Else
            _blnCut = False
        End If
    End Sub


End Class
