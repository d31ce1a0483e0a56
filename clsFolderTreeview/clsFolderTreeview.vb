' A Windows Forms TreeView that shows folders under four fixed roots: Desktop, with Personal,
' Computer and Network beneath it. Subfolders are loaded lazily. LoadTree builds the roots and
' calls InitSubDir, which lists a folder's subfolders, recurses only toward the InitialDir path
' and gives unread folders a "Dummy" child so they show an expand sign. Before a folder is read it
' is passed to AddWatcher, whose watchers share the global colFSWatcher collection and re-raise
' their events as the ONFSWatcher_* events; UpdateTreeview, DeleteTVItem and label editing keep
' node names, tags and watchers in step. Drag and drop asks copy or move through a menu and leaves
' the file work to host handlers of CopyOrMoveFiles, DeleteFiles and DropImage. Option Compare
' Text makes plain = and <> on strings case-insensitive here, but not IndexOf or Replace.
Option Compare Text
Imports System.IO
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro

''' <summary>
''' Each folder node keeps its full path in both Name and Tag, so Nodes.Find(path, True) locates
''' every node for a folder; the same folder can appear more than once, for example under Desktop
''' and again under Computer.
''' </summary>
Public Class ClsFolderTreeview
    Inherits TreeView
    Implements IFrmLang

    ' Members
    Private Const ClassName As String = "clsFolderTreeview"

    '  Fields
    Protected _tvDesktop As TreeNode
    ''' <summary>
    ''' These root nodes and _tvDesktop are assigned by LoadTree and compared by reference in
    ''' GetRootNode, GetPathNode, BeforeLabelEdit and InitSubDir, so they must be the very node
    ''' objects held in the tree.
    ''' </summary>
    Protected _tvPersonal As TreeNode
    Protected _tvComputer As TreeNode
    Protected _tvNetwork As TreeNode
    Protected _lastContextMenu As ContextMenuStrip
    Protected _EditMenu As ToolStripMenuItem
    ''' <summary>
    ''' Backing store for the protected _SelNode property. It holds the node whose FolderSelected
    ''' event was last accepted, or the node InitSubDir matched to InitialDir.
    ''' </summary>
    Protected __SelNode As TreeNode
    Protected _InitialDir As String
    ''' <summary>
    ''' Set to undefined by clsTVDragDrop before the copy/move menu opens, then set by the three
    ''' menu click handlers; the drop handler spins until it changes.
    ''' </summary>
    Protected CopyMove As enumCopyMove
    Private _Application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
    ''' <summary>
    ''' Scroll direction read by TimerTVScroll_Tick: -1 scrolls up, 1 scrolls down, 0 does nothing.
    ''' </summary>
    Protected m_iScrollDir As SByte
    Private mHoverNode As TreeNode             'holds hover node
    Private mDragOverNode As TreeNode          'holds node when DragOver event occurs
    ''' <summary>
    ''' Counts TimerTVHover ticks while the pointer stays on one node; once it passes 8 the node's
    ''' first child is made visible, which expands the node.
    ''' </summary>
    Private mHovercount As Integer             'used to time expanding of node
    ''' <summary>
    ''' Painted red during a drag and reset to White when the drag leaves, drops or ends.
    ''' </summary>
    Protected _HighlightedNode As TreeNode
    ''' <summary>
    ''' BeforeSelect raises FolderSelected for a selection with action Unknown only while this is
    ''' Left; the constructor starts it at Left.
    ''' </summary>
    Private _MouseButton As Windows.Forms.MouseButtons
    ''' <summary>
    ''' While True, BeforeSelect returns at once, so the node selections caused by rebuilding the
    ''' tree raise no FolderSelected.
    ''' </summary>
    Protected _blnDontRaiseEvents As Boolean 'True if executing code should ignore events

    ''' <summary>
    ''' Set on LostFocus and read by GotFocus to decide whether the current node is selected again.
    ''' </summary>
    Private _blnLostFocus As Boolean 'if lost focus and gets it again then we select the last selected node
    Private _blnFirstFocus As Boolean = True

    '  Event declarations
    Public Event ONFSWatcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
    Public Event ONFSWatcher_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
    Public Event ONFSWatcher_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
    Public Event ONFSWatcher_Disposed(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event ONFSWatcher_Error(ByVal sender As Object, ByVal e As System.IO.ErrorEventArgs)
    Public Event ONFSWatcher_Renamed(ByVal sender As Object, ByVal e As System.IO.RenamedEventArgs)
    ''' <summary>
    ''' Raised from BeforeSelect with a folder path that exists; a handler that sets Cancel on the
    ''' arguments stops the selection.
    ''' </summary>
    Public Event FolderSelected(ByVal Sender As Object, ByVal e As ClsGlobal.FolderSelectedEventArgs)
    ''' <summary>
    ''' Raised when a rename moves the folder held in InitialDir, with the new path in the
    ''' arguments.
    ''' </summary>
    Public Event PathChanged(ByVal Sender As Object, ByVal e As ClsGlobal.FolderSelectedEventArgs)
    ''' <summary>
    ''' Declared ByRef so the handler can report success through CopySuccessful, which clsTVDragDrop
    ''' reads right after raising it.
    ''' </summary>
    Public Event CopyOrMoveFiles(ByVal Sender As Object, ByRef e As CopyOrMoveFilesEventArgs)
    ''' <summary>
    ''' Raised after a folder dragged out of this tree ended with a Move effect while the source
    ''' folder still exists.
    ''' </summary>
    Public Event DeleteFiles(ByVal Sender As Object, ByRef e As DeleteFilesEventArgs)
    ''' <summary>
    ''' Raised when a bitmap is dropped on a node and the user picked copy or move; InsertSuccessful
    ''' in the arguments sets the drop effect.
    ''' </summary>
    Public Event DropImage(ByVal Sender As Object, ByRef e As ImgDroppedEventArgs)

    ''' <summary>
    ''' Arguments for CopyOrMoveFiles: the dropped paths, the menu choice and the target node's
    ''' folder path.
    ''' </summary>
    Public Class CopyOrMoveFilesEventArgs
        Inherits System.EventArgs

        Public fdl() As String
        Public CopyOrMove As enumCopyMove
        Public Path As String
        ''' <summary>
        ''' Stays False unless a handler sets it; False turns the drop effect into None and lets
        ''' clsTVDragDrop try the bitmap data next.
        ''' </summary>
        Public CopySuccessful As Boolean

        Public Sub New(ByVal fdl() As String, ByVal CopyOrMove As enumCopyMove, Optional ByVal destPath As String = Nothing)
            Me.fdl = fdl
            Me.CopyOrMove = CopyOrMove
            Me.Path = destPath
        End Sub
    End Class

    ''' <summary>
    ''' Arguments for DropImage; the image, choice and target path are read-only, while only
    ''' InsertSuccessful is written by the handler.
    ''' </summary>
    Public Class ImgDroppedEventArgs
        Inherits System.EventArgs

        Public ReadOnly img As Image
        Public ReadOnly CopyOrMove As enumCopyMove
        Public ReadOnly Path As String
        Public InsertSuccessful As Boolean

        Public Sub New(ByRef droppedImage As Image, ByVal CopyOrMove As enumCopyMove, Optional ByVal destPath As String = Nothing)
            Me.img = droppedImage
            Me.CopyOrMove = CopyOrMove
            Me.Path = destPath
        End Sub
    End Class

    ''' <summary>
    ''' Lets DeleteTVItem call itself again on the UI thread with its one string argument.
    ''' </summary>
    Public Delegate Sub SetTextCallback(ByVal text As String)

    Public Property blnDontRaiseEvent() As Boolean
        Get
            Return _blnDontRaiseEvents
        End Get
        Set(ByVal value As Boolean)
            _blnDontRaiseEvents = value
        End Set
    End Property

    Public Property blnLostFocus() As Boolean
        Get
            Return _blnLostFocus
        End Get
        Set(ByVal value As Boolean)
            _blnLostFocus = value
        End Set
    End Property
    Public Property blnFirstFocus() As Boolean
        Get
            Return _blnFirstFocus
        End Get
        Set(ByVal value As Boolean)
            _blnFirstFocus = value
        End Set
    End Property

    Public Property EditMenu() As ToolStripMenuItem
        Get
            Return _EditMenu
        End Get
        Set(ByVal value As ToolStripMenuItem)
            _EditMenu = value
        End Set
    End Property
    ''' <summary>
    ''' The setter paints the new node red but leaves the color of the previously highlighted node
    ''' as it was; the drag handlers reset colors to White themselves.
    ''' </summary>
    Public Property HighlightedNode() As TreeNode
        Get
            Return _HighlightedNode
        End Get
        Set(ByVal value As TreeNode)
            _HighlightedNode = value
            If _HighlightedNode IsNot Nothing Then
                _HighlightedNode.BackColor = Color.Red
            End If
        End Set
    End Property


    Public Property Application() As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
        Get
            Return _Application
        End Get
        Set(ByVal value As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
            _Application = value
        End Set
    End Property

    ReadOnly Property tvDesktop() As TreeNode
        Get
            Return _tvDesktop
        End Get
    End Property
    ReadOnly Property tvComputer() As TreeNode
        Get
            Return _tvComputer
        End Get
    End Property
    ReadOnly Property tvPersonal() As TreeNode
        Get
            Return _tvPersonal
        End Get
    End Property
    ''' <summary>
    ''' Public access to the same node as the protected _SelNode property.
    ''' </summary>
    Public Property SelNode() As TreeNode
        Get
            Return _SelNode
        End Get
        Set(ByVal value As TreeNode)
            _SelNode = value

        End Set
    End Property
    ''' <summary>
    ''' The target path: InitSubDir loads the branches leading to it and sets _SelNode when it meets
    ''' a folder with exactly this path.
    ''' </summary>
    Public Property InitialDir() As String
        Get
            Return _InitialDir
        End Get
        Set(ByVal value As String)
            _InitialDir = value
        End Set
    End Property


    ''' <summary>
    ''' Holds the current SelNode
    ''' </summary>
    Protected Property _SelNode() As TreeNode
        Get
            Return __SelNode
        End Get
        Set(ByVal value As TreeNode)
            __SelNode = value
        End Set
    End Property


    ''' <summary>
    ''' Nodes.Find matches node names through the whole tree. A single match is removed and True
    ''' returned; several matches are removed only when Removedoubles is True; otherwise, including
    ''' no match, nothing changes and False is returned. Example: a key found under Desktop and
    ''' under Computer with Removedoubles False returns False and keeps both.
    ''' </summary>
    Public Overridable Function RemoveNodeByKey(ByVal key As String, Optional ByVal Removedoubles As Boolean = False) As Boolean
        Dim Nodes = Me.Nodes.Find(key, True)
        If Nodes.Length = 1 Then
            Nodes(0).Remove()
            Return True
        ElseIf Nodes.Length > 1 Then
            If Removedoubles Then
                For Each Node As TreeNode In Nodes
                    Node.Remove()
                Next
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Loads the folder tree down to the Personal files folder
    ''' </summary>
    Public Overridable Sub LoadTree()

        Dim start As Int64 = Now.Ticks
        Dim elapsed As TimeSpan = New TimeSpan(0)
        ' The wait cursor stays until the Finally block, even when a step fails.
        Me.Cursor = Cursors.WaitCursor

        Dim path As String
        Try
            path = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) '' Desktop directory

            ' BeginUpdate, the event flag and Clear all come before any node is added, so the
            ' rebuild neither repaints node by node nor raises FolderSelected; Finally undoes
            ' both.
            Me.BeginUpdate()
            _blnDontRaiseEvents = True
            Me.Nodes.Clear()

            '' Desktop directory
            gStatus = "clsFolderTreeview.LoadTree Add TVDEsktop"
            ' Add sets the node key "Root", but Name is replaced by the Desktop path right after,
            ' so Find by path reaches this node.
            _tvDesktop = Me.Nodes.Add("Root", GetLang("Desktop", "Desktop", Me))
            _tvDesktop.Tag = path
            _tvDesktop.Name = path
            _tvDesktop.ImageKey = "DESKTOP"
            _tvDesktop.SelectedImageKey = "DESKTOP"

            ' FirstOnly with an empty InitDir makes InitSubDir use InitialDir, so only subfolders
            ' on the way to it are read; other folders get just a Dummy child.
            InitSubDir(_tvDesktop, _tvDesktop, Nothing, False, "", True)
            elapsed = New TimeSpan(Now.Ticks - start)
            start = Now.Ticks
            '' Personal directory
            If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso _
                Environment.OSVersion.Version.CompareTo(New Version(6, 0, 0, 0)) > 0 Then
                '' Vista or later

                path = System.IO.Path.GetDirectoryName(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal))
            Else
                path = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If

            gStatus = "clsFolderTreeview.LoadTree Add TVPersonal"
            _tvPersonal = _tvDesktop.Nodes.Add("Personal", GetLang("Personal", "Eigene Dateien", Me))
            _tvPersonal.Tag = path
            _tvPersonal.Name = path
            ' When InitialDir is exactly this folder, ignoring case, Personal becomes the node
            ' selected after the rebuild.
            If String.Equals(path, InitialDir, StringComparison.InvariantCultureIgnoreCase) Then
                _SelNode = _tvPersonal
                gStatus = "clsFolderTreeview.LoadTree SelNode found: " & _SelNode.Name
            End If

            _tvPersonal.ImageKey = "PERSONAL"
            _tvPersonal.SelectedImageKey = "PERSONAL"
            InitSubDir(_tvPersonal, _tvPersonal, Nothing, False, "", True)
            elapsed = New TimeSpan(Now.Ticks - start)
            start = Now.Ticks
            '' Computer directory
            gStatus = "clsFolderTreeview.LoadTree Add TVComputer"
            ' GetFolderPath returns an empty string for MyComputer because it is not a file system
            ' folder, so the drive listing below is the branch normally taken.
            path = System.Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)
            _tvComputer = _tvDesktop.Nodes.Add("Computer", GetLang("Computer", "Computer", Me))
            _tvComputer.Tag = path
            _tvComputer.Name = path
            _tvComputer.ImageKey = "MYCOMP"
            _tvComputer.SelectedImageKey = "MYCOMP"

            If path = "" Then
                '' XP earlier
                For Each doItem As System.IO.DriveInfo In System.IO.DriveInfo.GetDrives
                    ' Each drive node is keyed and named by its root, such as "C:\", which is the
                    ' key LoadTree(path) later finds through GetPathRoot.
                    Dim drivenode As TreeNode = _tvComputer.Nodes.Add(doItem.RootDirectory.ToString, doItem.RootDirectory.ToString)
                    drivenode.Tag = doItem.RootDirectory.ToString
                    drivenode.Name = doItem.RootDirectory.ToString
                    ' Drive types other than fixed, CD-ROM and removable get no image key.
                    If doItem.DriveType = IO.DriveType.Fixed Then
                        drivenode.ImageKey = "DRIVE"
                        drivenode.SelectedImageKey = "DRIVE"
                    ElseIf doItem.DriveType = IO.DriveType.CDRom Then
                        drivenode.ImageKey = "CDDRIVE"
                        drivenode.SelectedImageKey = "CDDRIVE"
                    ElseIf doItem.DriveType = IO.DriveType.Removable Then
                        drivenode.ImageKey = "FLOPPY"
                        drivenode.SelectedImageKey = "FLOPPY"
                    End If
                    ' Drives are loaded with Computer as their root node, again only along the
                    ' InitialDir path.
                    InitSubDir(drivenode, _tvComputer, Nothing, False, "", True)
                Next
            Else
                InitSubDir(_tvComputer, _tvComputer, Nothing, False, "", True)
            End If

            elapsed = New TimeSpan(Now.Ticks - start)
            start = Now.Ticks


            ' Two separator characters plus the machine name give a UNC-style path such as \\PC.
            ' The Network node gets no children here; NodeMouseClick adds them.
            Dim slash As String = System.IO.Path.DirectorySeparatorChar & System.IO.Path.DirectorySeparatorChar
            path = slash & System.Environment.MachineName
            _tvNetwork = _tvDesktop.Nodes.Add("Network", GetLang("Network", "Network", Me))
            _tvNetwork.Tag = path
            _tvNetwork.Name = path
            _tvNetwork.ImageKey = "NETWORK"
            _tvNetwork.SelectedImageKey = "NETWORK"
        Catch ex As Exception
            ' An error leaves the roots added up to that point; Finally still ends the update and
            ' turns events back on.
            ClsErrorHandling.HandleError(ex, "")
        Finally
            Me.EndUpdate()
            _blnDontRaiseEvents = False
            Me.Cursor = Cursors.Default
        End Try

        ' Selection happens after the event flag is cleared, but BeforeSelect returns early for
        ' the node equal to _SelNode, so this raises no FolderSelected.
        If _SelNode IsNot Nothing Then
            gStatus = "clsFolderTreeview.LoadTree SelNode selected: " & _SelNode.Name
            _SelNode.EnsureVisible()
            Me.SelectedNode = _SelNode
        Else
            gStatus = "clsFolderTreeview.LoadTree Selnode is nothing!"
        End If
        elapsed = New TimeSpan(Now.Ticks - start)
        start = Now.Ticks
    End Sub

    ''' <summary>
    ''' Expands the Folder Treeview to the path
    ''' </summary>
    ''' <param name="path">Path node to expand to</param>
    ''' <remarks></remarks>
    Public Sub LoadTree(ByVal path As String)

        ' Loads and selects the branch holding path, building the roots first when they do not
        ' exist yet.
        gStatus = "clsFolderTreeview.LoadTree2 STart"
        Me.Cursor = Cursors.WaitCursor
        Me.BeginUpdate()

        gStatus = "clsFolderTreeview.LoadTree2 Loading path " & path


        Try
            If _tvDesktop Is Nothing Then
                LoadTree()
            End If

            Dim RootNode As TreeNode
            Dim n As TreeNode
            Dim Nodes() As TreeNode
            Dim NodeKey As String
            ' IndexOf here is a case-sensitive culture comparison. A path inside the Desktop
            ' folder starts from the Desktop node, one inside the Personal node's folder starts
            ' from Personal, and any other starts from its drive root. Example: "D:\work\x" gives
            ' the key "D:\".
            If path.IndexOf(_tvDesktop.Name) <> -1 Then '' Path is on Desktop
                NodeKey = _tvDesktop.Name
            ElseIf path.IndexOf(_tvPersonal.Name) <> -1 Then
                '' Path is on Personal
                NodeKey = _tvPersonal.Name
            Else
                NodeKey = System.IO.Path.GetPathRoot(path)
            End If

            ' Find can return the same folder under several roots; each copy is loaded toward path
            ' with its own root node.
            Nodes = Me.Nodes.Find(NodeKey, True)

            If Nodes.GetUpperBound(0) >= 0 Then
                For Each n In Nodes
                    RootNode = GetRootNode(n)
                    InitSubDir(n, RootNode, Nothing, False, path, True)
                Next
            Else
                ' No node has this key, for example a drive attached after LoadTree or a UNC root
                ' from GetPathRoot; it is added under Computer with the FLOPPY image.
                n = Nothing
                n = _tvComputer.Nodes.Add(NodeKey, NodeKey)
                n.Tag = NodeKey
                n.Name = NodeKey
                n.ImageKey = "FLOPPY"
                n.SelectedImageKey = "FLOPPY"
                InitSubDir(n, _tvComputer, Nothing, False, path, True)
            End If

            ' InitSubDir set _SelNode if it reached a folder equal to path.
            If _SelNode IsNot Nothing Then
                _SelNode.EnsureVisible()
                Me.SelectedNode = _SelNode
            End If

        Catch ex As Exception
            ClsErrorHandling.HandleError(ex, "")
        Finally
            Me.EndUpdate()

            Me.Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Loads the folder tree back down to the folder 'n'
    ''' </summary>
    ''' <param name="n">Folder node to start with</param>
    Protected Overridable Sub InitSubDir(ByRef n As TreeNode, ByRef rootNode As TreeNode, Optional ByVal drive As System.IO.DriveInfo = Nothing, _
                                         Optional ByVal GetAll As Boolean = False, Optional ByVal InitDir As String = "", Optional ByVal FirstOnly As Boolean = False)
        ' Parameters: n is the folder node to fill; rootNode is the top branch it belongs to;
        ' drive replaces the path taken from Tag; GetAll loads the whole subtree; InitDir is the
        ' path to open toward; FirstOnly reads a folder only if it lies on the way to InitDir and
        ' otherwise gives it a Dummy child.
        Const sub_name = "clsFolderTreeview.InitSubDir"

        gStatus = sub_name & " getPath"


        ' A Nothing node is ignored silently.
        If n Is Nothing Then
            Exit Sub
        End If

        ' The Dummy placeholder is removed first so that the real subfolders replace it; if the
        ' folder turns out empty or unreadable the node keeps no children.
        If n.Nodes("Dummy") IsNot Nothing Then
            n.Nodes.Remove(n.Nodes("Dummy"))
        End If

        ' The folder path comes from the Tag, or from the drive root when a drive is passed.
        Dim path As String = If(drive Is Nothing, CStr(n.Tag), drive.RootDirectory.ToString)
        gStatus = sub_name & " TestPath " & path
        SetStatusLabel(GetLang("Loading", "Lade ", Me) & path)

        ' A node with an empty Tag gets no children.
        If String.IsNullOrEmpty(path) Then
            Exit Sub
        End If

        Dim blnDirExists As Boolean
        ' InitDir falls back to InitialDir and, if that is empty too, to an empty string, so the
        ' IndexOf tests below never receive Nothing.
        If String.IsNullOrEmpty(InitDir) Then
            InitDir = _InitialDir
        End If

        If String.IsNullOrEmpty(InitDir) Then
            InitDir = ""
            gStatus = sub_name & " Initdir is empty!"
        End If
        Try
            blnDirExists = DirectoryExists(path)
        Catch ex As Exception
            blnDirExists = False
        End Try

        If Not blnDirExists Then
            Exit Sub
        End If

        ' Paths matching RegExBak are never loaded or watched.
        If RegExBak.IsMatch(path) Then
            Exit Sub
        End If

        gStatus = sub_name & " path " & path
        Me.Cursor = Cursors.WaitCursor

        Try
            ' AddWatcher returns True only when the folder has been deleted, and the folder is
            ' then left without children. A folder that is already watched, or whose watcher could
            ' not be started, returns False and is loaded (again).
            If Not AddWatcher(path) Then
                ' The matching EndUpdate and the cursor reset are in the Finally block, so they
                ' run on every way out of this Try.
                Me.BeginUpdate()
                Dim CurNode As TreeNode
                Dim ExpandNode As Boolean
                Dim SkipDir As Boolean
                If blnDirExists Then
                    If FirstOnly Then
                        ' ExpandNode is still False at this point, so the listing goes on only
                        ' with GetAll or when InitDir contains this folder's path; any other
                        ' folder jumps to addDummy and gets only a placeholder child.
                        If GetAll OrElse ExpandNode Then
                        ElseIf InitDir.IndexOf(path, StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                        Else
                            GoTo addDummy
                        End If
                    End If
                    Dim subDir As String()
                    Try
                        gStatus = sub_name & " Get Directories"
                        ' A folder that refuses access leaves subDir as Nothing and gets no
                        ' children; other IO errors end up in the silent IOException catch further
                        ' down.
                        subDir = System.IO.Directory.GetDirectories(path)
                    Catch ex As System.UnauthorizedAccessException
                        gStatus = sub_name & String.Format(GetLang("Unauthorized", " Zugriff auf {0} nicht erlaubt!", Me), path) & vbNewLine & ex.Message
                        subDir = Nothing
                    End Try

                    If subDir IsNot Nothing Then

                        ' Sorting the full paths orders siblings by name, as they share the same
                        ' parent prefix; nodes that already exist keep their place.
                        Array.Sort(subDir)

                        Dim dircount As Integer = subDir.GetUpperBound(0) + 1
                        ' The progress bar is reset to this folder's subfolder count; a recursive
                        ' call resets it again for its own folder, and Finally hides it.
                        If gStatusProgressbar IsNot Nothing Then
                            gStatusProgressbar.Value = 0
                            gStatusProgressbar.Maximum = dircount
                            gStatusProgressbar.Visible = True

                        End If

                        gStatus = sub_name & " Add Directories Count:" & dircount

                        For i As Integer = 0 To dircount - 1
                            Dim currentDir As String = subDir(i)
                            gStatus = sub_name & " Browse Dir Dir: " & currentDir


                            If gStatusProgressbar IsNot Nothing Then
                                gStatusProgressbar.Maximum = subDir.GetUpperBound(0) + 1
                                gStatusProgressbar.Value = i + 1
                            End If

                            ' A folder gone since the listing, the recycle bin and RegExBak matches are always skipped. Hidden,
                            ' system or temporary folders are skipped only when InitDir does not
                            ' lie under them, so a hidden target folder stays reachable. A folder gone
                            ' since Directory.Exists reads its attributes as -1 and is skipped too.
                            If Not Directory.Exists(currentDir) OrElse currentDir.IndexOf("$RECYCLE.BIN") <> -1 OrElse RegExBak.IsMatch(currentDir) _
                                OrElse (InitDir.IndexOf(currentDir, StringComparison.CurrentCultureIgnoreCase) = -1 _
                                AndAlso (New DirectoryInfo(currentDir).Attributes And (FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.Temporary)) <> 0) Then

                                SkipDir = True
                                ExpandNode = True

                            Else
                                SkipDir = False
                                ExpandNode = False
                            End If

                            gStatus = sub_name & " Add Directory " & currentDir
                            ' The first test, case-insensitive under Option Compare Text, keeps a
                            ' folder from being added as its own child.
                            If currentDir <> n.Name AndAlso Not RegExBak.IsMatch(currentDir) AndAlso Not SkipDir Then

                                gStatus = sub_name & " Get Subnode " & currentDir
                                ' Try to get matching node
                                CurNode = n.Nodes(currentDir)
                                If CurNode Is Nothing Then
                                    gStatus = sub_name & " Create Subnode " & currentDir
                                    ' The node text is the last path segment, while key, Name and
                                    ' Tag hold the full path.
                                    CurNode = n.Nodes.Add(currentDir, System.IO.Path.GetFileName(currentDir))
                                    CurNode.Tag = currentDir
                                    CurNode.Name = currentDir

                                End If
                                ' Exact match, ignoring case: this node becomes _SelNode and is
                                ' selected once loading ends.
                                If String.Equals(currentDir, InitDir, StringComparison.InvariantCultureIgnoreCase) Then '' Found InitDir
                                    _SelNode = CurNode
                                    gStatus = sub_name & " SelNode found: " & _SelNode.Name
                                    ExpandNode = True
                                ElseIf InitDir.IndexOf(currentDir, StringComparison.CurrentCultureIgnoreCase) <> -1 Then '' Matching node
                                    ExpandNode = True
                                ElseIf InitDir.IndexOf(n.Name, StringComparison.CurrentCultureIgnoreCase) <> -1 Then '' Matching parent node
                                    ExpandNode = True
                                Else
                                    ExpandNode = False
                                End If

                                gStatus = sub_name & " GetAll or not " & currentDir
                                Try
                                    ' The Desktop fallback stays in InitDir for the rest of the
                                    ' loop and is passed to every recursive call.
                                    If String.IsNullOrEmpty(InitDir) Then
                                        InitDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                                    End If
                                    ' Recursion happens with GetAll, or when InitDir contains this
                                    ' subfolder's path.
                                    If GetAll OrElse InitDir.IndexOf(currentDir, StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                                        If Not GetAll Then
                                            If rootNode IsNot Nothing Then
                                                If _tvDesktop IsNot Nothing AndAlso (currentDir.IndexOf(_tvDesktop.Name) <> -1 OrElse _
                                                    _tvDesktop.Name.IndexOf(currentDir) <> -1 AndAlso _
                                                    InitDir.IndexOf(_tvDesktop.Name) <> -1) AndAlso (rootNode IsNot _tvDesktop) Then
                                                ElseIf _tvPersonal IsNot Nothing AndAlso (currentDir.IndexOf(_tvPersonal.Name) <> -1 OrElse _
                                                    _tvPersonal.Name.IndexOf(currentDir) <> -1 AndAlso _
                                                    InitDir.IndexOf(_tvPersonal.Name) <> -1) AndAlso (rootNode IsNot _tvPersonal) Then
                                                Else
                                                    InitSubDir(CurNode, rootNode, Nothing, GetAll, InitDir, FirstOnly)
                                                End If
                                            Else
                                                InitSubDir(CurNode, rootNode, Nothing, GetAll, InitDir, FirstOnly)
                                            End If
                                        Else
                                            InitSubDir(CurNode, rootNode, Nothing, GetAll, InitDir, FirstOnly)
                                        End If

                                    End If


                                Catch ex As Exception
                                    ' A failure in one subfolder is reported and the loop goes on
                                    ' with the next.
                                    ClsErrorHandling.HandleError(ex, "")
                                End Try

                            Else
                                ' Skipped folders count as expanded so that a FirstOnly listing
                                ' does not stop on them.
                                ExpandNode = True
                            End If
                            ' In FirstOnly mode without GetAll the listing stops right after
                            ' adding the first subfolder that is neither InitDir, nor on its path,
                            ' nor the child of a folder on its path.
                            If FirstOnly AndAlso Not GetAll AndAlso Not ExpandNode Then Exit For
                        Next

                    End If
                Else
addDummy:
                    ' The Dummy child makes the node show an expand sign; BeforeExpand, and
                    ' BeforeSelect when it finds a Dummy first child, load the real subfolders.
                    n.Nodes.Add("Dummy", "Dummy")
                End If


            End If
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        Catch ex As Exception
            ' IO and access errors above are dropped without a message; other errors are reported.
            ' In every case the node keeps the children added before the error.
            ClsErrorHandling.HandleError(ex, "")
        Finally
            Me.EndUpdate()
            Me.Cursor = Cursors.Default
            If gStatusProgressbar IsNot Nothing Then
                gStatusProgressbar.Visible = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only from the FileNotFoundException handler; every other path, including one
    ''' already in colFSWatcher, returns the default False.
    ''' </summary>
    Public Function AddWatcher(ByVal Path As String) As Boolean
        Dim Watcher As FileSystemWatcher = Nothing
        gStatus = "clsFolderTreeview.AddWatcher AddWatcher"
        If Not colFSWatcher.Contains(Path) Then
            gStatus = "clsFolderTreeview.AddWatcher adding watcher for " & Path
            Try
                ' The watcher watches only this folder; events are re-raised through the handlers
                ' attached below, and each new watcher is added to colFSWatcher.
                Watcher = New FileSystemWatcher(Path)
                Watcher.EnableRaisingEvents = True
                Watcher.Filter = ""
                ' Without subdirectories a change two levels down is reported only by the watcher
                ' of the folder where it happens, so each loaded folder needs its own watcher.
                Watcher.IncludeSubdirectories = False
                Watcher.NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.Size Or IO.NotifyFilters.LastWrite

                AddHandler Watcher.Changed, AddressOf FSWatcher_Changed
                AddHandler Watcher.Created, AddressOf FSWatcher_Created
                AddHandler Watcher.Deleted, AddressOf FSWatcher_Deleted
                AddHandler Watcher.Disposed, AddressOf FSWatcher_Disposed
                AddHandler Watcher.Error, AddressOf FSWatcher_Error
                AddHandler Watcher.Renamed, AddressOf FSWatcher_Renamed
                colFSWatcher.Add(Watcher)
            Catch ex As System.IO.FileNotFoundException
                gStatus = "clsFolderTreeview.AddWatcher Watcher.FileNotfound"
                ' A watcher that failed part way through setup is disposed and not added to
                ' colFSWatcher.
                If Watcher IsNot Nothing Then
                    Watcher.Dispose()
                End If
                Watcher = Nothing
                '' Folder has been deleted
                AddWatcher = True
            Catch ex As Exception
                gStatus = "clsFolderTreeview.AddWatcher Watcher.Exception"
                If Watcher IsNot Nothing Then
                    Watcher.Dispose()
                End If
                Watcher = Nothing
            End Try


        End If
    End Function

    ''' <summary>
    ''' Walks up from n until it reaches Desktop, Personal, Computer or Network and returns that
    ''' node. A node under Desktop\Personal returns Personal, because Personal is met before
    ''' Desktop. A node outside those branches returns its top ancestor, and Nothing throws.
    ''' </summary>
    Public Function GetRootNode(ByVal n As TreeNode) As TreeNode
        If n Is Nothing Then
            Throw New ApplicationException("GetRootNode: Node is nothing")
        End If
        While n.Parent IsNot Nothing
            If n IsNot _tvDesktop AndAlso n IsNot _tvPersonal AndAlso n IsNot _tvComputer AndAlso n IsNot _tvNetwork Then
                n = n.Parent
            Else
                Return n
            End If
        End While

        Return n
    End Function


    ''' <summary>
    ''' Returns the word of the node text under point p; separators are space, comma, period,
    ''' semicolon and hyphen. The loop widens a measured prefix until it is wider than the offset,
    ''' keeping start just after the last separator seen. Example: text "ab cd" with the pointer on
    ''' "d" gives start 3, last 5 and returns "cd". A pointer on the first character, past the text
    ''' or off any node returns Nothing.
    ''' </summary>
    Public Function GetWordAt(ByVal p As System.Drawing.Point) As String
        Dim n As TreeNode = GetNodeAt(p)
        Dim start As Integer = 0
        Dim last As Integer = -1
        Dim word As String = ""
        If n IsNot Nothing Then
            word = n.Text
            last = word.Length - 1
            Dim txtwidth As Integer = Windows.Forms.TextRenderer.MeasureText(word, n.NodeFont).Width
            Dim pos As Integer = p.X - n.Bounds.Left
            Dim nstart As Integer
            For i As Integer = 1 To word.Length
                If " ,.;-".IndexOf(word.Substring(i - 1, 1)) <> -1 Then
                    start = i
                End If
                If Windows.Forms.TextRenderer.MeasureText(word.Substring(0, i), n.NodeFont).Width > pos Then
                    nstart = i - 1
                    Exit For
                End If
            Next
            If nstart > 0 Then
                If start > -1 Then
                    last = word.Length
                    For i As Integer = start To word.Length - 1
                        If " ,.;-".IndexOf(word.Substring(i, 1)) <> -1 Then
                            last = i
                            Exit For
                        End If
                    Next
                End If
            Else
                start = -1
                last = -1
            End If

        End If
        If start > -1 AndAlso last > 0 Then
            Return word.Substring(start, last - start)
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Walks up to the ancestor whose parent is Desktop, Personal or Computer, for example the
    ''' drive node "C:\" for any folder below it under Computer.
    ''' </summary>
    Private Function GetPathNode(ByVal n As TreeNode) As TreeNode
        While n.Parent IsNot Nothing
            If n.Parent IsNot _tvDesktop AndAlso n.Parent IsNot _tvPersonal AndAlso n.Parent IsNot _tvComputer Then
                n = n.Parent
            Else
                Return n
            End If
        End While

        Return n
    End Function
    ''' <summary>
    ''' The node Name is the full path. A rename goes ahead only for a non-empty label on a folder
    ''' that is not a drive root, and only if the label differs from the current folder name
    ''' ignoring case, so a change of case alone is cancelled. Open files are closed, watchers below
    ''' the node are disabled, and an undo entry is recorded before the folder is renamed.
    ''' </summary>
    Protected Overridable Sub ClsFolderTreeview_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles Me.AfterLabelEdit
        If e.Node Is Nothing Then Return
        Dim Path As String = e.Node.Name
        If Not String.IsNullOrEmpty(e.Label) AndAlso IO.Directory.GetDirectoryRoot(Path) <> Path AndAlso IO.Path.GetFileName(Path) <> e.Label Then
            Try
                RaiseCloseAllOpenFiles(e.Node, Path)

                ' With blnFirst True the renamed node's own watcher is left running; only its
                ' descendants' watchers stop raising events.
                DisableWatchers(e.Node, True, False)

                AddToUndo(Path, IO.Path.Combine(IO.Path.GetDirectoryName(Path), e.Label), GetLang("Rename", "Umbenennen", Me), clsUndo.EnumActionType.Rename, Nothing, "", Nothing, False, Nothing, "")
                RemoveFromRedo(Path)
                ' RenameDirectory takes only the new folder name, not a path, which is why the
                ' label is passed as it is.
                My.Computer.FileSystem.RenameDirectory(Path, e.Label)
            Catch ex As Exception
                UpdateWatchers(Path, Path)
                ' On failure the label change is cancelled and the message shown, so the node
                ' keeps its old text.
                e.CancelEdit = True
                MsgBox(ex.Message)
            End Try
        Else
            e.CancelEdit = True
        End If

    End Sub

    ''' <summary>
    ''' The expanded node is read in full with FirstOnly False. Then each child that has no children
    ''' yet gets a FirstOnly pass, which gives it a Dummy or a listing, so the children show expand
    ''' signs one level ahead. Children that already have a Dummy are skipped.
    ''' </summary>
    Protected Overridable Sub clsTVBeforeExpand(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles Me.BeforeExpand
        gStatus = "clsFolderTreeview.clsTVBeroreExpand Start"
        Try
            Me.BeginUpdate()

            InitSubDir(e.Node, GetRootNode(e.Node), Nothing, False, "", False)
            Dim n As TreeNode
            For Each n In e.Node.Nodes
                If n.Nodes.Count = 0 Then
                    gStatus = "clsFolderTreeview.clsTVBeroreExpand getting SubDirs for node " & n.Name
                    InitSubDir(n, GetRootNode(n), Nothing, False, "", True)
                End If
            Next

        Catch ex As Exception
            ClsErrorHandling.HandleError(ex, "clsFolderTreeview.clsTVBeforeExpand")
        Finally
            Me.EndUpdate()
        End Try
    End Sub

#Region "FSWatcher"
    ''' <summary>
    ''' FileSystemWatcher raises its events on a thread pool thread unless a SynchronizingObject is
    ''' set, so handlers of these events run off the UI thread; UpdateTreeview and DeleteTVItem
    ''' marshal back themselves.
    ''' </summary>
    Private Sub FSWatcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        RaiseEvent ONFSWatcher_Changed(sender, e)
    End Sub

    Private Sub FSWatcher_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        RaiseEvent ONFSWatcher_Created(sender, e)
    End Sub

    Private Sub FSWatcher_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        RaiseEvent ONFSWatcher_Deleted(sender, e)
    End Sub

    Private Sub FSWatcher_Disposed(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent ONFSWatcher_Disposed(sender, e)
    End Sub

    Private Sub FSWatcher_Error(ByVal sender As Object, ByVal e As System.IO.ErrorEventArgs)
        RaiseEvent ONFSWatcher_Error(sender, e)
    End Sub

    Private Sub FSWatcher_Renamed(ByVal sender As Object, ByVal e As System.IO.RenamedEventArgs)
        RaiseEvent ONFSWatcher_Renamed(sender, e)
    End Sub
    ''' <summary>
    ''' Events are switched off and the handlers removed before Dispose, so disposing does not reach
    ''' the ONFSWatcher_Disposed event.
    ''' </summary>
    Private Sub RemoveFSWatcher(ByVal w As FileSystemWatcher)
        w.EnableRaisingEvents = False
        RemoveHandler w.Changed, AddressOf FSWatcher_Changed
        RemoveHandler w.Created, AddressOf FSWatcher_Created
        RemoveHandler w.Deleted, AddressOf FSWatcher_Deleted
        RemoveHandler w.Disposed, AddressOf FSWatcher_Disposed
        RemoveHandler w.Error, AddressOf FSWatcher_Error
        RemoveHandler w.Renamed, AddressOf FSWatcher_Renamed

        w.Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' Depth first: children are handled before the node. blnFirst True skips the starting node
    ''' itself. blnEnable False stops events and True starts them again. A node with no entry in
    ''' colFSWatcher is only logged, and an exception while setting the flag is ignored.
    ''' </summary>
    Public Sub DisableWatchers(ByRef n As TreeNode, Optional ByVal blnFirst As Boolean = True, Optional ByVal blnEnable As Boolean = False)

        For Each child As TreeNode In n.Nodes
            DisableWatchers(child, False, blnEnable)
        Next

        If Not blnFirst Then
            If colFSWatcher.Contains(n.Name) Then
                With colFSWatcher(n.Name)
                    Try
                        .EnableRaisingEvents = blnEnable
                    Catch

                    End Try
                End With
            Else
                gLog.WriteEntry("Watcher " & n.Name & " not found!")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Points the watcher registered for oldPath at NewPath. It is removed before its Path changes
    ''' and added again afterwards. When NewPath is empty or already has a watcher, the old one is
    ''' stopped and disposed.
    ''' </summary>
    Public Sub UpdateWatcher(ByVal oldPath As String, ByVal NewPath As String)
        If colFSWatcher.Contains(oldPath) Then
            Dim Watcher As FileSystemWatcher = colFSWatcher(oldPath)
            colFSWatcher.Remove(oldPath)
            If NewPath <> "" AndAlso Not colFSWatcher.Contains(NewPath) Then
                Watcher.Path = NewPath
                Watcher.EnableRaisingEvents = True
                colFSWatcher.Add(Watcher)
            Else
                Watcher.EnableRaisingEvents = False
                Watcher.Dispose()
                Watcher = Nothing
            End If
        Else
            gStatus = "Watcher " & oldPath & " not found!"
        End If
    End Sub

    Public Delegate Sub UpdateLVItemCallBack(ByVal F As String, ByVal OldF As String)
    ''' <summary>
    ''' With OldPath a folder was renamed, or deleted if NewPath is empty: every node for OldPath is
    ''' updated or removed. Without OldPath, NewPath is a new folder: its parent node, or the
    ''' grandparent if the parent is not in the tree, is loaded again toward NewPath. Example:
    ''' "C:\a\b\new" reloads the "C:\a\b" node.
    ''' </summary>
    Public Overridable Sub UpdateTreeview(ByVal NewPath As String, Optional ByVal OldPath As String = "", Optional ByVal blnGetAll As Boolean = False)
        Dim n As TreeNode
        If Me.InvokeRequired Then
            Dim d As New UpdateLVItemCallBack(AddressOf UpdateTreeview)
            ' Only NewPath and OldPath are passed, so the call on the UI thread runs with
            ' blnGetAll at its default False.
            Me.Invoke(d, New Object() {NewPath, OldPath})
        Else


            If OldPath <> "" Then
                Dim fnodes = Me.Nodes.Find(OldPath, True)
                ' The Select only logs a folder found twice within the same root branch; copies
                ' under different roots are expected. The For Each below reassigns n anyway.
                Select Case fnodes.GetUpperBound(0)
                    Case 0
                        n = fnodes(0)
                    Case Is > 0
                        If GetRootNode(fnodes(0)) Is GetRootNode(fnodes(1)) Then
                            gLog.WriteEntry(GetLang("NodeDouble", "Ordner doppelt: ", Me) & OldPath)
                        End If
                    Case Else
                        n = Nothing
                End Select

                For Each n In fnodes

                    If NewPath <> "" Then

                        ' The node's key, Tag and text follow the new path; UpdateNodes then
                        ' rewrites every descendant.
                        n.Name = NewPath
                        n.Tag = NewPath
                        n.Text = System.IO.Path.GetFileName(NewPath)
                        UpdateNodes(n, OldPath, NewPath)
                        UpdateWatchers(OldPath, NewPath)
                        ' PathChanged is raised before _InitialDir is updated, so handlers still
                        ' see the old path in InitialDir.
                        If OldPath = _InitialDir Then
                            RaiseEvent PathChanged(n, New FolderSelectedEventArgs(NewPath))
                            _InitialDir = NewPath
                        End If
                    Else
                        UpdateWatchers(OldPath, NewPath)
                        n.Remove()
                    End If
                Next
            Else
                Dim ParentPath As String = IO.Path.GetDirectoryName(NewPath)


                Dim fnodes = Me.Nodes.Find(ParentPath, True)
                If fnodes.GetUpperBound(0) = -1 AndAlso Not String.IsNullOrEmpty(ParentPath) Then
                    ParentPath = IO.Path.GetDirectoryName(ParentPath)
                    fnodes = Me.Nodes.Find(ParentPath, True)
                End If
                Select Case fnodes.GetUpperBound(0)
                    Case 0
                        n = fnodes(0)
                    Case Is > 0
                        If GetRootNode(fnodes(0)) Is GetRootNode(fnodes(1)) Then
                            gLog.WriteEntry(GetLang("NodeDouble", "Ordner doppelt: ", Me) & OldPath)
                        End If
                    Case Else
                        n = Nothing
                End Select
                For Each n In fnodes
                    InitSubDir(n, GetRootNode(n), Nothing, blnGetAll, NewPath, False)

                Next
            End If

        End If
    End Sub
    ''' <summary>
    ''' Removes every node for path on the UI thread after the watchers for it are updated with an
    ''' empty new path; a duplicate within one root branch is also shown in a message box.
    ''' </summary>
    Public Sub DeleteTVItem(ByVal path As String)
        Dim n As TreeNode
        If Me.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf DeleteTVItem)
            Me.Invoke(d, New Object() {path})
        Else
            Dim fnodes = Me.Nodes.Find(path, True)
            Select Case fnodes.GetUpperBound(0)
                Case 0
                    n = fnodes(0)
                Case Is > 0
                    If GetRootNode(fnodes(0)) Is GetRootNode(fnodes(1)) Then
                        MsgBox(GetLang("NodeDouble", "Ordner doppelt: ", Me) & path)
                        gLog.WriteEntry(GetLang("NodeDouble", "Ordner doppelt: ", Me) & path)
                    End If
                Case Else
                    n = Nothing
            End Select
            UpdateWatchers(path, "")
            For Each n In fnodes
                n.Remove()
            Next

        End If

    End Sub
    ''' <summary>
    ''' Replaces OldPath with NewPath in the Tag and Name of every descendant, recursively. Replace
    ''' is case-sensitive and replaces every occurrence. Example: OldPath "C:\a" to "C:\b" turns
    ''' "C:\a\x" into "C:\b\x". The old Name is kept in strPath so its watcher can be moved.
    ''' </summary>
    Private Sub UpdateNodes(ByVal n As TreeNode, ByVal OldPath As String, ByVal NewPath As String)
        Dim strPath As String
        Dim ChildNode As TreeNode
        For Each ChildNode In n.Nodes
            ' The Dummy placeholder of an unloaded folder holds no path.
            If ChildNode.Name = "Dummy" Then Continue For
            strPath = DirectCast(ChildNode.Tag, String)
            strPath = strPath.Replace(OldPath, NewPath)
            ChildNode.Tag = strPath
            strPath = ChildNode.Name
            ChildNode.Name = ChildNode.Name.Replace(OldPath, NewPath)
            UpdateWatcher(strPath, ChildNode.Name)
            UpdateNodes(ChildNode, OldPath, NewPath)
            ' Only the event is raised here for a descendant that was InitialDir; _InitialDir
            ' itself is not changed in this method.
            If strPath = _InitialDir Then
                RaiseEvent PathChanged(ChildNode, New FolderSelectedEventArgs(ChildNode.Name))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Renaming is refused for the four root nodes and for drive roots, where
    ''' GetDirectoryRoot("C:\") returns "C:\" itself.
    ''' </summary>
    Private Sub clsTVBeforeLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles Me.BeforeLabelEdit
        If e.Node Is _tvComputer Then
            e.CancelEdit = True
        ElseIf e.Node Is _tvDesktop Then
            e.CancelEdit = True
        ElseIf e.Node Is _tvPersonal Then
            e.CancelEdit = True
        ElseIf e.Node Is _tvNetwork Then
            e.CancelEdit = True
        ElseIf IO.Directory.GetDirectoryRoot(e.Node.Name) = e.Node.Name Then
            e.CancelEdit = True
        End If
    End Sub
#Region "Translation"
    ''' <summary>
    ''' A given language is stored globally first, then this control and the copy/move menu are
    ''' translated.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        If Language <> "" Then
            ClsGlobal.Language(True) = Language
        End If

        ClsGlobal.InitLang(Me, 0, "")
        InitCmnu(Me.cmnuCopyMove, Me.Name)
    End Sub

#End Region


#Region "Drag"

#Region "Handles"


    ''' <summary>
    ''' The first tick only counts. Each later tick counts while the hovered node is still the
    ''' drag-over node; on the ninth tick the first child is made visible, which expands the node
    ''' and stops the timer. A node without a first child keeps counting. Leaving the node, or
    ''' losing either node, stops the timer and clears the count.
    ''' </summary>
    Private Sub TimerTVHover_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerTVHover.Tick
        gStatus = "clsFolderTreeview.TimerTVHover_Tick Start"
        If mHovercount = 0 Then
            mHovercount += 1
        ElseIf mHovercount >= 1 Then
            If mHoverNode IsNot Nothing AndAlso mDragOverNode IsNot Nothing Then
                If mHoverNode Is mDragOverNode Then
                    mHovercount += 1
                    If mHovercount > 8 Then
                        If mHoverNode.FirstNode IsNot Nothing Then
                            mHoverNode.FirstNode.EnsureVisible()
                            mHovercount = 0
                            TimerTVHover.Enabled = False 'stop expanding this node
                        End If
                    End If
                Else
                    mHoverNode = Nothing
                    TimerTVHover.Enabled = False
                    mHovercount = 0
                End If
            Else
                TimerTVHover.Enabled = False
                mHoverNode = Nothing
                mHovercount = 0
            End If
        End If
    End Sub

    'sroll timer for scrolling up or down the treeview
    Private Sub TimerTVScroll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerTVScroll.Tick
        gStatus = "clsFolderTreeview.TimerTVScroll_Tick Start"
        ' Each tick sends one WM_VSCROLL line up or down, so scrolling goes on at the timer rate
        ' until the direction is reset to 0.
        If m_iScrollDir = -1 Then
            clsApi.SendMessage(Me.Handle, clsApi.WM_VSCROLL, clsApi.SB_LINEUP, 1)
        ElseIf m_iScrollDir = 1 Then
            clsApi.SendMessage(Me.Handle, clsApi.WM_VSCROLL, clsApi.SB_LINEDOWN, 1)
        End If
    End Sub

    ''' <summary>
    ''' The dragged node's folder path goes out as FileDrop data with copy and move allowed.
    ''' DoDragDrop blocks until the drop ends. blnDropped is cleared before the drag and set by
    ''' clsTVDragDrop, so DeleteFiles is raised only after a drop in that handler reported Move
    ''' while the source folder still exists.
    ''' </summary>
    Protected Overridable Sub clsTVItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles Me.ItemDrag
        Dim n As TreeNode
        Dim droppedData As DataObject
        Dim selectedEffect As DragDropEffects 'holds dragdrop effect chosen
        gStatus = "clsFolderTreeview.clsTVItemDrag Start"
        If e.Item IsNot Nothing Then
            n = CType(e.Item, TreeNode)
            Dim sDir() As String
            ReDim sDir(0)
            Try
                sDir(0) = n.Name

                If sDir.Length > 0 Then
                    gStatus = "clsFolderTreeview.clsTVItemDrag DoDragDrop Files: " & sDir.Length
                    droppedData = New DataObject(DataFormats.FileDrop, sDir)
                    blnDropped = False
                    selectedEffect = Me.DoDragDrop(droppedData, DragDropEffects.Copy Or DragDropEffects.Move)
                    gStatus = "clsFolderTreeview.clsTVItemDrag DoDragDrop Effect: " & [Enum].GetName(selectedEffect.GetType, selectedEffect)
                    If _HighlightedNode IsNot Nothing Then
                        _HighlightedNode.BackColor = Color.White
                    End If
                    If blnDropped AndAlso selectedEffect = DragDropEffects.Move AndAlso DirectoryExists(sDir(0)) Then
                        RaiseEvent DeleteFiles(n, New DeleteFilesEventArgs(sDir))
                    End If
                End If
            Catch ex As Exception
                ClsErrorHandling.HandleError(ex, "clsFolderTreeview.clsTVItemDrag")
            End Try
        End If
    End Sub

    Private Sub clsTVDragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DragLeave
        'if we leave the listview then turn off timer to scroll listview
        m_iScrollDir = 0
        ' Leaving the control also stops auto-scrolling and clears the highlight.
        TimerTVScroll.Enabled = False
        If _HighlightedNode IsNot Nothing Then
            _HighlightedNode.BackColor = Color.White
        End If
    End Sub


    ''' <summary>
    ''' File lists and bitmaps are accepted with Copy or Move allowed. The rest runs only when the
    ''' pointer reaches a node other than mDragOverNode: the highlight moves, scrolling starts
    ''' within 10 pixels of an edge, and the hover timer starts for a collapsed node. Example:
    ''' client height 300 and Y 295 gives 305 &gt; 300, so it scrolls down; Y 5 scrolls up.
    ''' </summary>
    Protected Overridable Sub clsTVDragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        Try
            gStatus = "clsFolderTreeview.clsTVDragOver Start"
            gStatus = "clsFolderTreeview.clsTVDragOver GetDataPresent"

            If (e.Effect = (DragDropEffects.Copy Or DragDropEffects.Move)) OrElse e.Data.GetDataPresent(DataFormats.FileDrop, True) OrElse e.Data.GetDataPresent(DataFormats.Bitmap, True) Then
                'i.e.; allow copy or move

                e.Effect = (DragDropEffects.Copy Or DragDropEffects.Move)
                Dim tv As ClsFolderTreeview = CType(sender, ClsFolderTreeview)
                Dim pXY = tv.PointToClient(New Point(e.X, e.Y))
                Dim n As TreeNode = tv.HitTest(pXY).Node
                If n IsNot mDragOverNode Then
                    If _HighlightedNode IsNot Nothing Then _HighlightedNode.BackColor = Color.White
                    If n IsNot Nothing Then
                        n.BackColor = Color.Red
                        _HighlightedNode = n
                    End If
                    If pXY.Y + 10 > Me.ClientRectangle.Height Then
                        m_iScrollDir = 1 ' scroll down
                        TimerTVScroll.Enabled = True
                    ElseIf pXY.Y < Me.ClientRectangle.Top + 10 Then
                        m_iScrollDir = -1 ' scroll up
                        TimerTVScroll.Enabled = True
                    Else
                        TimerTVScroll.Enabled = False
                    End If

                    gStatus = "clsFolderTreeview.clsTVDragOver GetNodeAt"
                    n = tv.GetNodeAt(pXY)
                    mDragOverNode = n
                    ' Only a collapsed node that has children and is not already being timed
                    ' restarts the hover count.
                    If (n IsNot Nothing) AndAlso ((n.FirstNode IsNot Nothing) AndAlso (Not n.FirstNode.IsVisible And Not (mHoverNode Is n))) Then
                        'if node collapsed and user hovered over likely drag destination then
                        'auto expand node
                        'reset hover variables
                        mHovercount = 0
                        mHoverNode = n
                        TimerTVHover.Enabled = True
                    End If
                End If
            End If
        Catch ex As Exception
            ClsErrorHandling.HandleError(ex, "clsFolderTreeview.clsTVDragOver")
        End Try

    End Sub

    ''' <summary>
    ''' The drop target is the node under the pointer, and its full path is the destination. File
    ''' lists are tried first; bitmaps only when no file copy or move succeeded. Both ask copy or
    ''' move through the same menu and report the handler's result as the drop effect.
    ''' </summary>
    Protected Overridable Sub clsTVDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop

        Dim CopyMoveFiles As CopyOrMoveFilesEventArgs
        Dim files() As String
        Dim DestPath As String
        Dim n As TreeNode
        Dim StartTime As Double
        Dim e_img_args As ImgDroppedEventArgs
        Dim img As Image

        Dim CopySuccessful As Boolean
        gStatus = "clsFolderTreeview.clsTVDragDrop Start"
        Try
            n = Me.HitTest(Me.PointToClient(New Point(e.X, e.Y))).Node
            StartTime = DateAndTime.Timer
            CopySuccessful = False
            ' blnDropped tells clsTVItemDrag that a drop took place, even when the user then
            ' cancels.
            blnDropped = True
            m_iScrollDir = 0
            TimerTVScroll.Enabled = False

            If n IsNot Nothing Then
                gStatus = "clsFolderTreeview.clsTVDragDrop GetDataPresent"
                If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
                    files = CType(e.Data.GetData(DataFormats.FileDrop, True), String())
                    If files.Length > 0 Then
                        DestPath = n.Name

                        CopyMove = enumCopyMove.undefined
                        cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
                        ' Pumps messages until a menu handler sets CopyMove, the app shuts down or
                        ' 10 seconds have passed since StartTime. Timer counts seconds since
                        ' midnight. On timeout CopyMove stays undefined, and the Case Else below
                        ' reports no effect.
                        While CopyMove = enumCopyMove.undefined
                            DoEvents(0)
                            If gShutdown Then Return
                            If DateAndTime.Timer - StartTime > 10 Then
                                Exit While
                            End If
                        End While
                        CopyMoveFiles = New CopyOrMoveFilesEventArgs(files, CopyMove, DestPath)

                        Select Case CopyMove
                            Case enumCopyMove.Copy
                                RaiseEvent CopyOrMoveFiles(n, CopyMoveFiles)

                                If CopyMoveFiles.CopySuccessful Then
                                    e.Effect = DragDropEffects.Copy
                                    CopySuccessful = True
                                Else
                                    e.Effect = DragDropEffects.None
                                End If
                            Case enumCopyMove.Move
                                RaiseEvent CopyOrMoveFiles(n, CopyMoveFiles)
                                If CopyMoveFiles.CopySuccessful Then
                                    e.Effect = DragDropEffects.Move
                                    CopySuccessful = True
                                Else
                                    e.Effect = DragDropEffects.None
                                End If

                            Case Else
                                e.Effect = DragDropEffects.None
                        End Select
                    End If
                End If
                ' This also runs after a cancelled file drop, so data carrying both files and a
                ' bitmap shows the menu a second time.
                If Not CopySuccessful Then
                    If e.Data.GetDataPresent(DataFormats.Bitmap) Then
                        img = CType(e.Data.GetData(DataFormats.Bitmap, True), Image)
                        If img IsNot Nothing AndAlso img.Width > 0 AndAlso img.Height > 0 Then
                            DestPath = n.Name

                            CopyMove = enumCopyMove.undefined
                            cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
                            ' The second wait measures from the same StartTime, so it shares the
                            ' 10 seconds begun at the drop.
                            While CopyMove = enumCopyMove.undefined
                                DoEvents(0)
                                If gShutdown Then Return
                                If DateAndTime.Timer - StartTime > 10 Then
                                    Exit While
                                End If
                            End While
                            e_img_args = New ImgDroppedEventArgs(img, CopyMove, DestPath)

                            Select Case CopyMove
                                Case enumCopyMove.Copy
                                    RaiseEvent DropImage(n, e_img_args)
                                    If e_img_args.InsertSuccessful Then
                                        e.Effect = DragDropEffects.Copy
                                    Else
                                        e.Effect = DragDropEffects.None
                                    End If
                                Case enumCopyMove.Move
                                    RaiseEvent DropImage(n, e_img_args)
                                    If e_img_args.InsertSuccessful Then
                                        e.Effect = DragDropEffects.Move
                                    Else
                                        e.Effect = DragDropEffects.None
                                    End If

                                Case Else
                                    e.Effect = DragDropEffects.None
                            End Select

                        End If

                    End If
                End If

            End If
            If _HighlightedNode IsNot Nothing Then
                _HighlightedNode.BackColor = Color.White
            End If

        Catch ex As Exception
            ClsErrorHandling.HandleError(ex, "clsFolderTreeview.clsTVDragDrop")
        End Try
    End Sub

    Private Sub cmnuCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuCopy.Click
        ' Setting CopyMove ends the wait loop in clsTVDragDrop.
        CopyMove = enumCopyMove.Copy

    End Sub

    Private Sub cmnuMove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuMove.Click
        CopyMove = enumCopyMove.Move
    End Sub

    Private Sub cmnuCopyMoveCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuCopyMoveCancel.Click
        CopyMove = enumCopyMove.Cancel
    End Sub

#End Region
#End Region


#Region "classevents"
    ''' <summary>
    ''' _MouseButton starts as Left so the first selection with action Unknown still raises
    ''' FolderSelected.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        _MouseButton = Windows.Forms.MouseButtons.Left
    End Sub
#End Region
    ''' <summary>
    ''' A click on the Network node takes the path returned by clsNetwork.GetNetworkFolders. If that
    ''' path exists and is not yet a child of Network, it is added under Network with the Network
    ''' node as its root and read with FirstOnly.
    ''' </summary>
    Protected Overridable Sub ClsFolderTreeview_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles Me.NodeMouseClick
        gStatus = "ClsFolderTreeview_NodeMouseClick Start"
        If e.Node Is _tvNetwork Then
            Dim newpath As String = clsNetwork.GetNetworkFolders("")
            If Not String.IsNullOrEmpty(newpath) And DirectoryExists(newpath) Then

                If _tvNetwork.Nodes(newpath) Is Nothing Then
                    Dim n As TreeNode = _tvNetwork.Nodes.Add(newpath, Path.GetFileName(newpath))
                    n.Tag = newpath
                    n.Name = newpath
                    n.ImageKey = "NETWORK"
                    n.SelectedImageKey = "NETWORK"
                    InitSubDir(n, e.Node, Nothing, False, "", True)
                    n.EnsureVisible()

                End If
            End If

        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then

        End If

    End Sub

    ''' <summary>
    ''' Returns early for the node already in _SelNode and during a rebuild. Otherwise it moves the
    ''' edit menu items and raises FolderSelected for an existing folder: Cancel blocks the
    ''' selection, and acceptance records the node in _SelNode. A node whose first child is Dummy
    ''' has its subfolders loaded. A missing folder raises nothing, and _SelNode stays unchanged.
    ''' </summary>
    Protected Overridable Sub ClsFolderTreeview_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeSelect
        Dim args As FolderSelectedEventArgs

        gStatus = "clsFolderTreeview.clsTVBeforeSelect Start"
        If e.Node IsNot Nothing Then
            If e.Node Is _SelNode Then
                Return
            End If

            If _blnDontRaiseEvents Then
                Return
            End If

            If HighlightedNode IsNot Nothing Then
                HighlightedNode.BackColor = Color.White
            End If

            Dim path As String = e.Node.Name

            ClsFolderTreeview_Enter(sender, e)

            gStatus = "clsFolderTreeview.clsTVBeforeSelect Raise evend FolderSelected path " & path
            ' Selections made by keyboard or mouse always pass. Those with action Unknown, such as
            ' setting SelectedNode in code, pass only while _MouseButton is Left; otherwise
            ' _MouseButton is set back to Left and nothing is raised.
            If (e.Action = TreeViewAction.Unknown AndAlso _MouseButton = Windows.Forms.MouseButtons.Left) OrElse e.Action <> TreeViewAction.Unknown Then
                If DirectoryExists(path) Then
                    args = New FolderSelectedEventArgs(path)
                    RaiseEvent FolderSelected(sender, args)
                    If args.Cancel = True Then
                        e.Cancel = True
                    Else
                        _SelNode = e.Node
                    End If
                    If e.Node.FirstNode IsNot Nothing AndAlso e.Node.FirstNode.Name = "Dummy" Then
                        ' The selection arguments derive from TreeViewCancelEventArgs, so the
                        ' BeforeExpand handler accepts them and loads the node's real subfolders.
                        clsTVBeforeExpand(sender, e)
                    End If
                End If

            Else
                _MouseButton = Windows.Forms.MouseButtons.Left
            End If
            gStatus = "clsFolderTreeview.clsTVBeforeSelect Finished"
        End If
    End Sub
    Private Sub ClsFolderTreeview_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        _blnLostFocus = True
    End Sub
    Private Sub ClsFolderTreeview_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        ' Runs on the first focus, or on refocus after LostFocus while clsGrafics.IsDrawing is not
        ' above 0, unless gblnDontSelectFocus is set. _SelNode is cleared because BeforeSelect
        ' ignores the node equal to it, and the timer then selects the current node again.
        If Not gblnDontSelectFocus AndAlso ((clsGrafics.IsDrawing <= 0 AndAlso _blnLostFocus) OrElse _blnFirstFocus) Then
            _blnLostFocus = False
            _blnFirstFocus = False
            _SelNode = Nothing
            tGotFocusSelect.Start()
        End If
    End Sub
    ''' <summary>
    ''' When this control's context menu is empty and already the recorded SelectedContextMenu, the
    ''' edit menu's items move into it. Otherwise leftover edit menu items go to the recorded menu.
    ''' In both cases this control's menu is then recorded.
    ''' </summary>
    Protected Sub ClsFolderTreeview_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Enter

        If _EditMenu IsNot Nothing AndAlso Me.ContextMenuStrip IsNot Nothing Then
            If Me.ContextMenuStrip.Items.Count = 0 AndAlso SelectedContextMenu Is Me.ContextMenuStrip Then
                ' Item 0 is taken out of the edit menu before it is added (Mono's Add does not
                ' remove it from its old owner), so the loop ends once the edit menu is empty.
                While _EditMenu.DropDownItems.Count > 0
                    Dim i = _EditMenu.DropDownItems(0)
                    _EditMenu.DropDownItems.RemoveAt(0)
                    Me.ContextMenuStrip.Items.Add(i)
                End While

            ElseIf SelectedContextMenu IsNot Nothing Then

                While _EditMenu.DropDownItems.Count > 0
                    Dim i = _EditMenu.DropDownItems(0)
                    _EditMenu.DropDownItems.RemoveAt(0)
                    SelectedContextMenu.Items.Add(i)
                End While
            End If
            SelectedContextMenu = Me.ContextMenuStrip
        End If

    End Sub
    Private Sub ClsFolderTreeview_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        gStatus = "clsFolderTreeview.ClsFolderTreeview_MouseDown Start"
        ' Any mouse button selects the node under the pointer, so a right click also selects
        ' before a context menu opens; this goes through BeforeSelect as a code selection.
        Dim n As TreeNode = Me.GetNodeAt(e.Location)

        If n IsNot Nothing Then
            gStatus = "clsFolderTreeview.ClsFolderTreeview_MouseDown SelNode: " & n.Name
            Me.SelectedNode = n
        End If
    End Sub

    Private Sub tGotFocusSelect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tGotFocusSelect.Tick
        ' The timer stops itself so it fires once per focus. The current node is passed as a new
        ' selection with action Unknown, and nothing happens if no node is selected.
        tGotFocusSelect.Stop()
        ClsFolderTreeview_BeforeSelect(sender, New TreeViewCancelEventArgs(Me.SelectedNode, False, TreeViewAction.Unknown))
    End Sub

End Class
