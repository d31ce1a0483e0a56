' A TreeView subclass that shows folders under a Desktop root with Personal, Computer and Network
' children, and fills each branch from the file system only when it is needed. LoadTree builds the
' roots. InitSubDir reads one folder's subdirectories, adds nodes keyed by full path, registers a
' FileSystemWatcher for that folder through AddWatcher in the shared colFSWatcher, and recurses
' only toward the initial directory. Rename and delete paths (UpdateTreeview, UpdateNodes,
' DeleteTVItem) find nodes by that path key and move or drop their watchers. Drag and drop asks
' copy or move through a context menu and raises CopyOrMoveFiles or DropImage. Selection goes
' through BeforeSelect, which raises FolderSelected unless _blnDontRaiseEvents is set.
Option Compare Text
Option Explicit On
Option Strict On
Imports System.Windows.Forms
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.clsSmallFunctions
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsApi
Imports LibBrabeTro
Imports vb = Microsoft.VisualBasic
Imports System.Linq
Imports System.Collections.Generic
Imports System.ComponentModel
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class ClsFolderTreeview
    Inherits TreeView
    Implements IFrmLang
#Region "Konstanten"
#End Region
#Region "Events"
    ''' <summary>
    ''' Passed to CopyOrMoveFiles when files are dropped on a node; the handler reports its result
    ''' in CopySuccessful, which clsTVDragDrop reads right after RaiseEvent to choose the drop
    ''' effect.
    ''' </summary>
    Public Class CopyOrMoveFilesEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Paths taken from the FileDrop data, or the single dragged folder path when the drag
        ''' started in this tree.
        ''' </summary>
        Public fdl As String()
        Public CopyOrMove As enumCopyMove
        Public Path As String
        ''' <summary>
        ''' Left False unless a handler sets it, in which case the drop ends with
        ''' DragDropEffects.None.
        ''' </summary>
        Public CopySuccessful As Boolean
        Public Sub New(ByVal fdl As String(), ByVal CopyOrMove As enumCopyMove, Optional ByVal path As String = Nothing)
            Me.fdl = fdl
            Me.CopyOrMove = CopyOrMove
            Me.Path = path
        End Sub
    End Class
    ''' <summary>
    ''' Passed to DropImage when bitmap data is dropped; only InsertSuccessful is writable, so the
    ''' handler can report back while image, operation and target path stay fixed.
    ''' </summary>
    Public Class ImgDroppedEventArgs
        Inherits EventArgs
        Public ReadOnly img As Image
        Public ReadOnly CopyOrMove As enumCopyMove
        Public ReadOnly Path As String
        Public InsertSuccessful As Boolean
        ''' <summary>
        ''' Img is taken ByRef, but only the reference is stored in the read-only field.
        ''' </summary>
        Public Sub New(ByRef Img As Image, ByVal CopyOrMove As enumCopyMove, Optional ByVal path As String = Nothing)
            Me.img = Img
            Me.CopyOrMove = CopyOrMove
            Me.Path = path
        End Sub
    End Class
    ''' <summary>
    ''' Delegate shapes used with Invoke so DeleteTVItem (one string) and UpdateTreeview (two
    ''' strings) can re-enter themselves on the UI thread.
    ''' </summary>
    Public Delegate Sub SetTextCallback(ByVal text As String)
    Public Delegate Sub UpdateLVItemCallBack(ByVal F As String, ByVal OldF As String)
#End Region
#Region "Properties"
    ''' <summary>
    ''' When True, the BeforeSelect handler returns at once, so selecting nodes in code raises no
    ''' FolderSelected; LoadTree sets the backing field for the duration of a rebuild.
    ''' </summary>
    Public Property blnDontRaiseEvent() As Boolean
        Get
            Return _blnDontRaiseEvents
        End Get
        Set(ByVal value As Boolean)
            _blnDontRaiseEvents = value
        End Set
    End Property
    ''' <summary>
    ''' Set by the LostFocus handler; GotFocus uses it to decide whether to re-run the selection
    ''' logic when focus returns.
    ''' </summary>
    Public Property blnLostFocus() As Boolean
        Get
            Return _blnLostFocus
        End Get
        Set(ByVal value As Boolean)
            _blnLostFocus = value
        End Set
    End Property
    ''' <summary>
    ''' Forces the GotFocus re-selection once even without a prior focus loss; GotFocus clears it.
    ''' </summary>
    Public Property blnFirstFocus() As Boolean
        Get
            Return _blnFirstFocus
        End Get
        Set(ByVal value As Boolean)
            _blnFirstFocus = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the menu whose drop-down items the Enter handler moves into the active context menu.
    ''' </summary>
    Public Property EditMenu() As ToolStripMenuItem
        Get
            Return _EditMenu
        End Get
        Set(ByVal value As ToolStripMenuItem)
            _EditMenu = value
        End Set
    End Property
    ''' <summary>
    ''' Setting a node paints it red, while setting Nothing leaves the old node red; the drag
    ''' handlers reset the old node to white before assigning a new one.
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
#End Region
    Public Property Application() As WindowsFormsApplicationBase
        Get
            Return Me._Application
        End Get
        Set(ByVal APP As WindowsFormsApplicationBase)
            Me._Application = APP
        End Set
    End Property
    ''' <summary>
    ''' Root nodes created by LoadTree; all three stay Nothing until LoadTree has run once.
    ''' </summary>
    Public ReadOnly Property tvDesktop() As TreeNode
        Get
            Return Me._tvDesktop
        End Get
    End Property
    Public ReadOnly Property tvComputer() As TreeNode
        Get
            Return Me._tvComputer
        End Get
    End Property
    Public ReadOnly Property tvPersonal() As TreeNode
        Get
            Return Me._tvPersonal
        End Get
    End Property
    ''' <summary>
    ''' Public face of _SelNode, the node that last passed BeforeSelect or was matched with the
    ''' initial directory while loading.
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
    ''' Directory that InitSubDir expands toward and selects when no other target is passed;
    ''' UpdateTreeview moves it when that folder is renamed.
    ''' </summary>
    Public Property InitialDir() As String
        Get
            Return _InitialDir
        End Get
        Set(ByVal value As String)
            _InitialDir = value
        End Set
    End Property
    Protected Property _SelNode() As TreeNode
        Get
            Return Me.__SelNode
        End Get
        Set(ByVal value As TreeNode)
            Me.__SelNode = value
        End Set
    End Property
    ''' <summary>
    ''' Nodes are found by Name, which holds the full path, across the whole tree. One match is
    ''' removed and gives True. Several matches are all removed only when Removedoubles is True;
    ''' otherwise nothing changes and the result is False, as it is for no match.
    ''' </summary>
    Public Overridable Function RemoveNodeByKey(ByVal key As String, Optional ByVal Removedoubles As Boolean = False) As Boolean
        Dim nodes() As TreeNode = Me.Nodes.Find(key, True)
        If nodes.Length = 1 Then
            nodes(0).Remove()
            Return True
        ElseIf nodes.Length > 1 Then
            If Removedoubles Then
                For Each n As TreeNode In nodes
                    n.Remove()
                Next
                Return True
            End If
        End If
        Return False
    End Function
#Region "News"
    ''' <summary>
    ''' Clears and rebuilds the whole tree. Each root is loaded with FirstOnly True, so only folders
    ''' on the way to InitialDir are expanded fully and other branches get just enough children to
    ''' show an expand glyph.
    ''' </summary>
    Public Overridable Sub LoadTree()
        Dim t As Long, ts As TimeSpan
        t = Now.Ticks
        ts = New TimeSpan()
        Dim NewPath As String
        Dim Sep As String

        Me.Cursor = Cursors.WaitCursor
        Try
            NewPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            Me.BeginUpdate()
            ' Keeps BeforeSelect from raising FolderSelected while nodes are being added; the
            ' Finally block clears it again.
            Me._blnDontRaiseEvents = True
            Me.Nodes.Clear()
            gStatus = "clsFolderTreeview.LoadTree Add TVDEsktop"

            ' The node is added with key "Root", but Name is then overwritten with the desktop
            ' path so Nodes.Find can locate it by path like every other node.
            Me._tvDesktop = Me.Nodes.Add("Root", GetLang("Desktop", "Desktop", Me))
            Me._tvDesktop.Tag = NewPath
            Me._tvDesktop.Name = NewPath
            Me._tvDesktop.ImageKey = "DESKTOP"
            Me._tvDesktop.SelectedImageKey = "DESKTOP"

            Me.InitSubDir(Me._tvDesktop, Me._tvDesktop, , , , True)

            ts = New TimeSpan(Now.Ticks - t)
            t = Now.Ticks

            If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.CompareTo(New Version(6, 0, 0, 0)) > 0 Then
                NewPath = IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
            Else
                NewPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If
            gStatus = "clsFolderTreeview.LoadTree Add TVPersonal"
            Me._tvPersonal = Me._tvDesktop.Nodes.Add("Personal", GetLang("Personal", "Eigene Dateien", Me))
            Me._tvPersonal.Tag = NewPath
            Me._tvPersonal.Name = NewPath

            ' Only an exact, case-insensitive match selects the Personal node itself; deeper
            ' matches are found by InitSubDir.
            If String.Equals(NewPath, InitialDir, StringComparison.InvariantCultureIgnoreCase) Then
                Me._SelNode = Me._tvPersonal
                gStatus = "clsFolderTreeview.LoadTree SelNode found: " & Me._SelNode.Name
            End If
            Me._tvPersonal.ImageKey = "PERSONAL"
            Me._tvPersonal.SelectedImageKey = "PERSONAL"

            Me.InitSubDir(Me._tvPersonal, Me._tvPersonal, , , , True)

            ts = New TimeSpan(Now.Ticks - t)
            t = Now.Ticks
            gStatus = "clsFolderTreeview.LoadTree Add TVComputer"
            ' GetFolderPath returns an empty string for MyComputer, since it has no file system
            ' path, which leads to the per-drive branch below.
            NewPath = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)
            Me._tvComputer = Me._tvDesktop.Nodes.Add("Computer", GetLang("Computer", "Computer", Me))
            Me._tvComputer.Tag = NewPath
            Me._tvComputer.Name = NewPath
            Me._tvComputer.ImageKey = "MYCOMP"
            Me._tvComputer.SelectedImageKey = "MYCOMP"

            ' Each drive becomes a child keyed by its root, such as "C:\"; drive types other than
            ' Fixed, CDRom and Removable get no image key.
            If NewPath = "" Then
                Dim Drive As IO.DriveInfo
                For Each Drive In IO.DriveInfo.GetDrives
                    Dim n As TreeNode = Me._tvComputer.Nodes.Add(Drive.RootDirectory.ToString, Drive.RootDirectory.ToString)
                    n.Tag = Drive.RootDirectory.ToString
                    n.Name = Drive.RootDirectory.ToString
                    If Drive.DriveType = IO.DriveType.Fixed Then
                        n.ImageKey = "DRIVE"
                        n.SelectedImageKey = "DRIVE"
                    ElseIf Drive.DriveType = IO.DriveType.CDRom Then
                        n.ImageKey = "CDDRIVE"
                        n.SelectedImageKey = "CDDRIVE"
                    ElseIf Drive.DriveType = IO.DriveType.Removable Then
                        n.ImageKey = "FLOPPY"
                        n.SelectedImageKey = "FLOPPY"
                    End If
                    ' All drive nodes pass the Computer node as their root, matching what
                    ' GetRootNode returns for nodes under it.
                    Me.InitSubDir(n, Me._tvComputer, , , , True)
                Next
            Else
                Me.InitSubDir(Me._tvComputer, Me._tvComputer, , , , True)
            End If

            ts = New TimeSpan(Now.Ticks - t)
            t = Now.Ticks

            ' Two separator characters followed by the machine name give a UNC-style path; no
            ' children are added here, they come from NodeMouseClick.
            Sep = System.IO.Path.DirectorySeparatorChar & System.IO.Path.DirectorySeparatorChar
            NewPath = Sep & Environment.MachineName
            Me._tvNetwork = Me._tvDesktop.Nodes.Add("Network", GetLang("Network", "Network", Me))
            Me._tvNetwork.Tag = NewPath
            Me._tvNetwork.Name = NewPath
            Me._tvNetwork.ImageKey = "NETWORK"
            Me._tvNetwork.SelectedImageKey = "NETWORK"

        Catch ex As Exception
            ' An error leaves the tree partly built; the Finally block still ends the update,
            ' clears the suppression flag and restores the cursor.
            HandleError(ex, "")
        Finally
            Me.EndUpdate()
            Me._blnDontRaiseEvents = False
            Me.Cursor = Cursors.Default
        End Try
        ' Assigning SelectedNode raises BeforeSelect, which returns early because e.Node is
        ' already _SelNode, so no FolderSelected is raised for this initial selection.
        If Me._SelNode IsNot Nothing Then
            gStatus = "clsFolderTreeview.LoadTree SelNode selected: " & Me._SelNode.Name
            Me._SelNode.EnsureVisible()
            Me.SelectedNode = Me._SelNode
        Else
            gStatus = "clsFolderTreeview.LoadTree Selnode is nothing!"
        End If
        ts = New TimeSpan(Now.Ticks - t)
        t = Now.Ticks
    End Sub
    ''' <summary>
    ''' Loads the branch that leads to path into an existing tree, building the tree first if
    ''' needed, then selects the node InitSubDir matched.
    ''' </summary>
    Public Sub LoadTree(ByVal path As String)
        gStatus = "clsFolderTreeview.LoadTree2 STart"

        Me.Cursor = Cursors.WaitCursor
        Me.BeginUpdate()
        gStatus = "clsFolderTreeview.LoadTree2 Loading path " & path
        Try
            Dim Node As TreeNode
            Dim nodes As TreeNode()
            Dim RootDir As String
            Dim RootNode As TreeNode
            If Me._tvDesktop Is Nothing Then
                Me.LoadTree()
            End If
            ' IndexOf here is case-sensitive. The desktop folder lies inside the profile folder,
            ' so testing Desktop first picks the more specific root; a path under neither uses its
            ' drive root, e.g. "D:\Data\X" gives "D:\".
            If path.IndexOf(Me._tvDesktop.Name) <> -1 Then
                RootDir = Me._tvDesktop.Name
            ElseIf path.IndexOf(Me._tvPersonal.Name) <> -1 Then
                RootDir = Me._tvPersonal.Name
            Else
                RootDir = IO.Path.GetPathRoot(path)
            End If

            ' The same path can exist under several roots; each copy is expanded toward path
            ' within its own root.
            nodes = Me.Nodes.Find(RootDir, True)
            If nodes.GetUpperBound(0) >= 0 Then
                For Each Node In nodes
                    RootNode = Me.GetRootNode(Node)
                    Me.InitSubDir(Node, RootNode, , , path, True)
                Next
            Else
                ' A root with no node yet, such as a drive attached after LoadTree, gets a new
                ' child under Computer with the FLOPPY image.
                Node = Nothing
                Node = Me._tvComputer.Nodes.Add(RootDir, RootDir)
                Node.Tag = RootDir
                Node.Name = RootDir
                Node.ImageKey = "FLOPPY"
                Node.SelectedImageKey = "FLOPPY"
                Me.InitSubDir(Node, Me._tvComputer, , , path, True)
            End If
            If Me._SelNode IsNot Nothing Then
                Me._SelNode.EnsureVisible()
                Me.SelectedNode = Me._SelNode
            End If
        Catch ex As Exception
            HandleError(ex, "")
        Finally
            Me.EndUpdate()
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Core loader. It takes the folder path from n.Tag or from drive, stops on an empty, missing
    ''' or RegExBak-matching path, and adds sorted subfolders as child nodes, reusing existing ones
    ''' by key. It recurses into every child when GetAll is True, otherwise only into children lying
    ''' on the path to InitDir. A child equal to InitDir becomes _SelNode, and FirstOnly ends the
    ''' loop early for branches off that path.
    ''' </summary>
    Protected Overridable Sub InitSubDir(ByRef n As TreeNode, ByRef rootNode As TreeNode, Optional ByVal drive As IO.DriveInfo = Nothing, Optional ByVal GetAll As Boolean = False, Optional ByVal InitDir As String = "", Optional ByVal FirstOnly As Boolean = False)
        Dim c As String = ClassName & ".InitSubDir"
        gStatus = c & " getPath"
        If n Is Nothing Then Exit Sub
        Dim Path As String
        If drive Is Nothing Then
            Path = CStr(n.Tag)
        Else
            Path = drive.RootDirectory.ToString()
        End If
        gStatus = c & " TestPath " & Path
        SetStatusLabel(GetLang("Loading", "Lade ", Me) & Path)

        ' A node without a path string has nothing to load.
        If String.IsNullOrEmpty(Path) Then Exit Sub

        ' Falls back to InitialDir, then to an empty string; with an empty InitDir, IndexOf finds
        ' no folder path in it, so only the folder attributes decide below.
        If String.IsNullOrEmpty(InitDir) Then
            InitDir = Me._InitialDir
        End If
        If String.IsNullOrEmpty(InitDir) Then
            InitDir = ""
            gStatus = c & " Initdir is empty!"
        End If
        Dim dirExists As Boolean
        ' Any error while checking the folder is treated as a missing folder.
        Try
            dirExists = DirectoryExists(Path)

        Catch ex As Exception
            dirExists = False
        End Try

        If Not dirExists Then Exit Sub

        ' A folder matching RegExBak is never expanded, and the same pattern keeps such folders
        ' out as children below.
        If RegExBak.IsMatch(Path) Then Exit Sub
        gStatus = c & " path " & Path
        ' The wait cursor is set only here, just before the Try, so the early Exit Sub lines above
        ' have nothing to restore.
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim matchPath As Boolean
            ' AddWatcher returns True only when creating a watcher for Path failed, and then no
            ' children are read; an already-watched folder gives False and loading continues.
            matchPath = Me.AddWatcher(Path)

            If matchPath Then
            Else
                Me.BeginUpdate()
                If dirExists Then
                    Dim Dirs() As String = Nothing
                    Try
                        gStatus = c & " Get Directories"
                        ' Access denied leaves Dirs as Nothing, so the node simply gets no
                        ' children and only the status text records it.
                        Dirs = System.IO.Directory.GetDirectories(Path)
                    Catch Ex As System.UnauthorizedAccessException
                        gStatus = c & String.Format(GetLang("Unauthorized", " Zugriff auf {0} nicht erlaubt!", Me), Path) _
                            & vbNewLine & Ex.Message
                    End Try

                    If Dirs IsNot Nothing Then
                        ' Sorting with the default string comparer means new child nodes are
                        ' appended in alphabetical order.
                        System.Array.Sort(Dirs)
                        Dim tmp As TreeNode
                        Dim Dir As String
                        Dim i As Integer
                        ' j is the number of subdirectories and also the progress bar maximum.
                        Dim j As Integer = Dirs.GetUpperBound(0) + 1
                        If gStatusProgressbar IsNot Nothing Then
                            gStatusProgressbar.Value = 0
                            gStatusProgressbar.Maximum = j
                            gStatusProgressbar.Visible = True
                        End If
                        gStatus = c & " Add Directories Count:" & j
                        If j > 0 Then
                            For i = 0 To j - 1
                                Dim blnNoINIT As Boolean
                                Dim blnMatchRoot As Boolean
                                Dir = Dirs(i)
                                gStatus = c & " Browse Dir Dir: " & Dir
                                If gStatusProgressbar IsNot Nothing Then
                                    gStatusProgressbar.Maximum = Dirs.GetUpperBound(0) + 1
                                    gStatusProgressbar.Value = i + 1
                                End If
                                ' blnNoINIT True means no node is added for this folder. The
                                ' recycle bin, RegExBak matches, and hidden, system or temporary
                                ' folders are skipped, unless InitDir contains the folder path:
                                ' with InitDir "C:\A\H\S", a hidden "C:\A\H" is still added.
                                If Dir.IndexOf("$RECYCLE.BIN") = -1 Then
                                    If RegExBak.IsMatch(Dir) Then 'nicht in Versionsliste
                                        blnNoINIT = True
                                        blnMatchRoot = True
                                    ElseIf InitDir.IndexOf(Dir, StringComparison.CurrentCultureIgnoreCase) <> -1 OrElse _
                                                      (IO.File.GetAttributes(Dir) And (IO.FileAttributes.Hidden Or _
                                                      IO.FileAttributes.System Or _
                                                      IO.FileAttributes.Temporary)) = 0 Then
                                        'Versteckte Ordner nicht hinzufügen
                                        blnNoINIT = False
                                        blnMatchRoot = False
                                    Else
                                        blnNoINIT = True
                                        blnMatchRoot = True
                                    End If
                                Else
                                    blnNoINIT = True
                                    blnMatchRoot = True
                                End If
                                gStatus = c & " Add Directory " & Dir

                                ' Skipped folders and a child whose path equals the parent's own
                                ' Name are not added.
                                If Dir <> n.Name AndAlso Not RegExBak.IsMatch(Dir) AndAlso Not blnNoINIT Then
                                    gStatus = c & " Get Subnode " & Dir
                                    ' Looking the child up by key reuses a node from an earlier
                                    ' load instead of adding a duplicate.
                                    tmp = n.Nodes(Dir)
                                    If tmp Is Nothing Then
                                        gStatus = c & " Create Subnode " & Dir
                                        tmp = n.Nodes.Add(Dir, IO.Path.GetFileName(Dir))
                                        tmp.Tag = Dir
                                        tmp.Name = Dir
                                    End If
                                    ' blnMatchRoot stays True for the target itself, for folders
                                    ' on its path, and for every child of a folder on that path.
                                    ' With InitDir "C:\A\B" and FirstOnly, all children of "C:\"
                                    ' and of "C:\A" are added, while a root off that path stops
                                    ' after its first added child.
                                    If String.Equals(Dir, InitDir, StringComparison.InvariantCultureIgnoreCase) Then
                                        Me._SelNode = tmp
                                        gStatus = c & " SelNode found: " & Me._SelNode.Name
                                        blnMatchRoot = True
                                    ElseIf InitDir.IndexOf(Dir, StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                                        blnMatchRoot = True
                                    ElseIf InitDir.IndexOf(n.Name, StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                                        blnMatchRoot = True
                                    Else
                                        blnMatchRoot = False
                                    End If
                                    gStatus = c & " GetAll or not " & Dir
                                    Try
                                        ' From here on an empty InitDir becomes the Desktop folder
                                        ' path, both for the decision below and for the recursive
                                        ' calls.
                                        If String.IsNullOrEmpty(InitDir) Then
                                            InitDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                                            Debug.WriteLine("No Init dir passed to InitSubDir. Funktion may not work correctly")
                                        End If
                                        ' Without GetAll, recursion only enters a child that
                                        ' InitDir contains, so only the path to the target is
                                        ' expanded in depth.
                                        If GetAll OrElse InitDir.IndexOf(Dir, StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                                            If Not GetAll Then
                                                If rootNode IsNot Nothing Then
                                                    If Me._tvDesktop IsNot Nothing Then
                                                        ' The desktop and personal folders are expanded only
                                                        ' under their own root node. With InitDir
                                                        ' "C:\Users\U\Desktop\P" and rootNode Computer, Dir
                                                        ' "C:\Users" is contained in the desktop path, so
                                                        ' the Computer branch stops there and the Desktop
                                                        ' root expands it instead.
                                                        If ((Dir.IndexOf(Me._tvDesktop.Name) <> -1) OrElse _
                                                                (Me._tvDesktop.Name.IndexOf(Dir) <> -1 AndAlso InitDir.IndexOf(Me._tvDesktop.Name) <> -1)) Then
                                                            If rootNode IsNot Me._tvDesktop Then
                                                                ' Exit Try skips only the recursion into this child;
                                                                ' its node stays in the tree and the loop goes on
                                                                ' with the next folder.
                                                                Exit Try
                                                            End If
                                                        End If
                                                    End If
                                                    If Me._tvPersonal IsNot Nothing Then
                                                        If ((Dir.IndexOf(Me._tvPersonal.Name) <> -1) OrElse _
                                                                (Me._tvPersonal.Name.IndexOf(Dir) <> -1 AndAlso InitDir.IndexOf(Me._tvPersonal.Name) <> -1)) Then
                                                            If rootNode IsNot Me._tvPersonal Then
                                                                Exit Try
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                InitSubDir(tmp, rootNode, , GetAll, InitDir, FirstOnly)
                                            Else
                                                InitSubDir(tmp, rootNode, , GetAll, InitDir, FirstOnly)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' An error in one child's recursion is reported and the
                                        ' siblings are still processed.
                                        HandleError(ex, "")
                                    End Try
                                Else
                                    ' Folders not added count as matching, so FirstOnly never
                                    ' stops because of a skipped folder.
                                    blnMatchRoot = True
                                End If
                                ' FirstOnly stops after the first added child that is off the
                                ' target path, which is enough to make the parent expandable.
                                If FirstOnly AndAlso Not GetAll AndAlso Not blnMatchRoot Then Exit For
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As System.IO.IOException
        Catch ex As System.UnauthorizedAccessException
        Catch ex As Exception
            ' IO and access exceptions are caught above without any report; other exceptions go to
            ' HandleError.
            HandleError(ex, "")
        Finally
            Me.EndUpdate()
            Me.Cursor = Cursors.Default
            If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Keeps at most one watcher per folder in colFSWatcher, looked up by path. It returns False
    ''' when the path is already watched or the new watcher was set up, and True when setup threw.
    ''' The constructor call sits outside the Try, so an exception from it goes to the caller.
    ''' </summary>
    Public Function AddWatcher(ByVal Path As String) As Boolean
        Dim sw As IO.FileSystemWatcher = Nothing
        gStatus = "clsFolderTreeview.AddWatcher AddWatcher"
        If Not colFSWatcher.Contains(Path) Then
            gStatus = "clsFolderTreeview.AddWatcher adding watcher for " & Path
            sw = New IO.FileSystemWatcher(Path)
            Try
                sw.EnableRaisingEvents = True
                sw.Filter = ""
                sw.IncludeSubdirectories = False
                sw.NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName _
                    Or IO.NotifyFilters.LastWrite Or IO.NotifyFilters.Size
                ' The watcher events are forwarded as the ONFSWatcher_* events. FileSystemWatcher
                ' raises them on pool threads unless SynchronizingObject is set, which is not done
                ' here.
                AddHandler sw.Changed, AddressOf FSWatcher_Changed
                AddHandler sw.Created, AddressOf FSWatcher_Created
                AddHandler sw.Deleted, AddressOf FSWatcher_Deleted
                AddHandler sw.Disposed, AddressOf FSWatcher_Disposed
                AddHandler sw.Error, AddressOf FSWatcher_Error
                AddHandler sw.Renamed, AddressOf FSWatcher_Renamed
                ' The watcher is stored only after every handler is attached; a failure before
                ' this line disposes it and it is never stored.
                colFSWatcher.Add(sw)
            Catch ex As System.IO.FileNotFoundException
                gStatus = "clsFolderTreeview.AddWatcher Watcher.FileNotfound"
                If sw IsNot Nothing Then
                    sw.Dispose()
                End If
                sw = Nothing
                Return True
            Catch ex As Exception
                gStatus = "clsFolderTreeview.AddWatcher Watcher.Exception"
                If sw IsNot Nothing Then
                    sw.Dispose()
                End If
                sw = Nothing
                Return True
            End Try
        End If
        Return False
    End Function
    ''' <summary>
    ''' Walks upward and returns the first of the four root nodes it meets. Personal, Computer and
    ''' Network lie under Desktop, so a node below Computer yields Computer. Desktop has no parent
    ''' and is returned by the final line, as is the top node of any branch outside these roots.
    ''' </summary>
    Public Function GetRootNode(ByVal n As TreeNode) As TreeNode
        If n Is Nothing Then
            Throw New System.ApplicationException("GetRootNode: Node is nothing")
        End If
        Do While n.Parent IsNot Nothing
            If n Is Me._tvDesktop OrElse n Is Me._tvPersonal OrElse n Is Me._tvComputer OrElse n Is Me._tvNetwork Then
                Return CType(n, TreeNode)
            End If
            n = n.Parent
        Loop
        Return CType(n, TreeNode)
    End Function
    ''' <summary>
    ''' Returns the word of the node text under point p, with " ,.;-" as separators. For "Data
    ''' Files", a click over "Files" sets WordStart to 5 after the space, and the search for the
    ''' next separator finds none, so the result is Substring(5, 5). A click over the first word
    ''' leaves WordStart at 0 and returns Nothing, as does a miss or a point beyond the text.
    ''' </summary>
    Public Function GetWordAt(ByVal p As Point) As String
        Dim Node As TreeNode = GetNodeAt(p)
        Dim Word As String
        Dim WordStart As Integer = 0
        Dim WordEnd As Integer = -1
        Word = ""
        If Not Node Is Nothing Then
            Word = Node.Text
            WordEnd = Word.Length - 1
            ' Len is measured but the loop below measures growing prefixes instead, counting
            ' characters until their width passes X.
            Dim Len As Integer = TextRenderer.MeasureText(Word, Node.NodeFont).Width
            Dim i As Integer
            Dim X As Integer = p.X - Node.Bounds.Left
            Dim EndChar As Integer
            For i = 1 To Word.Length
                If " ,.;-".IndexOf(Word.Substring(i - 1, 1)) <> -1 Then
                    WordStart = i
                End If
                If TextRenderer.MeasureText(Word.Substring(0, i), Node.NodeFont).Width > X Then
                    EndChar = i - 1
                    Exit For
                End If
            Next

            If EndChar > 0 Then
                If WordStart > -1 Then
                    WordEnd = Word.Length
                    For i = WordStart To Word.Length - 1
                        If " ,.;-".IndexOf(Word.Substring(i, 1)) <> -1 Then
                            WordEnd = i
                            Exit For
                        End If
                    Next
                End If
            Else
                WordStart = -1
                WordEnd = -1
            End If
        End If
        If WordStart > 0 AndAlso WordEnd > 0 Then
            Return Word.Substring(WordStart, WordEnd - WordStart)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Walks up to the node directly below Desktop, Personal or Computer, such as a drive node, and
    ''' returns the top node when no such parent is met.
    ''' </summary>
    Private Function GetPathNode(ByVal n As TreeNode) As TreeNode
        Do While n.Parent IsNot Nothing
            If n.Parent IsNot Me._tvDesktop AndAlso _
                n.Parent IsNot Me._tvPersonal AndAlso _
                n.Parent IsNot Me._tvComputer Then
                n = n.Parent
            Else
                Return n
            End If
        Loop
        Return n
    End Function
    ''' <summary>
    ''' Renames the folder on disk after a label edit. The edit is refused for an empty label, a
    ''' drive root or an unchanged name. Before the rename, open files under the node are closed,
    ''' its descendants' watchers are disabled and an undo entry is recorded. On failure, watchers
    ''' are restored for the old path and the label reverts; the node's Name and Tag are not changed
    ''' here.
    ''' </summary>
    Protected Overridable Sub ClsFolderTreeview_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles Me.AfterLabelEdit
        If e.Node Is Nothing Then Exit Sub
        Dim oldPath As String = e.Node.Name
        Dim Path As String 'Neuer Pfadname bei rename oder Ordnertauschen
        If Not String.IsNullOrEmpty(e.Label) AndAlso Not IO.Directory.GetDirectoryRoot(oldPath) = oldPath _
            AndAlso Not IO.Path.GetFileName(oldPath) = e.Label Then
            Try
                RaiseCloseAllOpenFiles(e.Node, oldPath)
                Me.DisableWatchers(e.Node)
                ' RenameDirectory takes only the new name, so the full new path is built
                ' separately for the undo entry.
                Path = IO.Path.Combine(IO.Path.GetDirectoryName(oldPath), e.Label)
                AddToUndo(oldPath, Path, GetLang("Rename", "Umbenennen", Me), clsUndo.EnumActionType.Rename, Nothing, "", Nothing, False, Nothing, "")
                RemoveFromRedo(oldPath)
                My.Computer.FileSystem.RenameDirectory(oldPath, e.Label)
            Catch ex As Exception
                UpdateWatchers(oldPath, oldPath)
                e.CancelEdit = True
                MsgBox(ex.Message)
            End Try
        Else
            e.CancelEdit = True
        End If
    End Sub
    ''' <summary>
    ''' Loads the expanding node's children, then gives each child without children one FirstOnly
    ''' load, so it shows an expand glyph before it is opened itself.
    ''' </summary>
    Protected Overridable Sub clsTVBeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeExpand
        'Wird als Eventhandler aufgerufen, wenn Unterpunkte aufgeklappt werden
        gStatus = "clsFolderTreeview.clsTVBeroreExpand Start"
        Try
            Me.BeginUpdate()
            Me.InitSubDir(e.Node, Me.GetRootNode(e.Node))
            For Each sn As TreeNode In e.Node.Nodes
                If sn.Nodes.Count = 0 Then
                    gStatus = "clsFolderTreeview.clsTVBeroreExpand getting SubDirs for node " & sn.Name
                    Me.InitSubDir(sn, Me.GetRootNode(sn), , , , True)
                End If
            Next
        Catch ex As Exception
            HandleError(ex, "clsFolderTreeview.clsTVBeforeExpand")
        Finally
            Me.EndUpdate()
        End Try
    End Sub
    Private Sub FSWatcher_Changed(ByVal sender As System.Object, ByVal e As System.IO.FileSystemEventArgs)
        RaiseEvent ONFSWatcher_Changed(sender, e)
    End Sub
    Private Sub FSWatcher_Created(ByVal sender As System.Object, ByVal e As System.IO.FileSystemEventArgs)
        RaiseEvent ONFSWatcher_Created(sender, e)
    End Sub
    Private Sub FSWatcher_Deleted(ByVal sender As System.Object, ByVal e As System.IO.FileSystemEventArgs)
        RaiseEvent ONFSWatcher_Deleted(sender, e)
    End Sub
    Private Sub FSWatcher_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RaiseEvent ONFSWatcher_Disposed(sender, e)
    End Sub
    Private Sub FSWatcher_Error(ByVal sender As System.Object, ByVal e As System.IO.ErrorEventArgs)
        RaiseEvent ONFSWatcher_Error(sender, e)
    End Sub
    Private Sub FSWatcher_Renamed(ByVal sender As System.Object, ByVal e As System.IO.RenamedEventArgs)
        RaiseEvent ONFSWatcher_Renamed(sender, e)
    End Sub
    ''' <summary>
    ''' Stops, unhooks and disposes a watcher; it does not take it out of colFSWatcher.
    ''' </summary>
    Private Sub RemoveFSWatcher(ByVal w As System.IO.FileSystemWatcher)
        w.EnableRaisingEvents = False
        RemoveHandler w.Changed, AddressOf FSWatcher_Changed
        RemoveHandler w.Created, AddressOf FSWatcher_Created
        RemoveHandler w.Deleted, AddressOf FSWatcher_Deleted
        RemoveHandler w.Disposed, AddressOf FSWatcher_Disposed
        RemoveHandler w.Error, AddressOf FSWatcher_Error
        RemoveHandler w.Renamed, AddressOf FSWatcher_Renamed
        w.Dispose()
    End Sub

    'ACHTUNG - Für eine Selektierte Datei oder Pfad kann es in der globalen Collection ColFSWatcher 2 Watcher geben! jeweils einer für den Pfad und dampfdatei mit dem Pfadnamen der datei!

    Public Sub DisableWatchers(ByRef n As TreeNode, Optional ByVal blnFirst As Boolean = True, Optional ByVal blnEnable As Boolean = False)
        ' Visits all descendants depth first and sets each watcher's EnableRaisingEvents to
        ' blnEnable, False by default. The node passed in has blnFirst True, so only its
        ' descendants are affected. A missing watcher is logged and an error while setting the
        ' flag is ignored.
        Dim fsw As IO.FileSystemWatcher
        For Each sn As TreeNode In n.Nodes
            Me.DisableWatchers(sn, False, blnEnable)
        Next
        If Not blnFirst Then
            If colFSWatcher.Contains(n.Name) Then
                fsw = colFSWatcher.Item(n.Name)
                Try
                    fsw.EnableRaisingEvents = blnEnable
                Catch
                End Try
            Else
                gLog.WriteEntry("Watcher " & n.Name & " not found!")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves a watcher from oldPath to NewPath. If NewPath is empty or already watched, the old
    ''' watcher is disabled and disposed instead. Renaming "C:\A" to "C:\B" with no watcher on
    ''' "C:\B" re-points the same object and stores it again.
    ''' </summary>
    Public Sub UpdateWatcher(ByVal oldPath As String, ByVal NewPath As String)
        Dim fsw As IO.FileSystemWatcher
        If colFSWatcher.Contains(oldPath) Then
            fsw = colFSWatcher.Item(oldPath)
            colFSWatcher.Remove(oldPath)
            If NewPath <> "" AndAlso Not colFSWatcher.Contains(NewPath) Then
                fsw.Path = NewPath
                fsw.EnableRaisingEvents = True
                colFSWatcher.Add(fsw)
            Else
                fsw.EnableRaisingEvents = False
                fsw.Dispose()
                fsw = Nothing
            End If
        Else
            gStatus = "Watcher " & oldPath & " not found!"
        End If
    End Sub
    ''' <summary>
    ''' With OldPath, every node with that path is renamed, or removed when NewPath is empty.
    ''' Without OldPath, NewPath is a new folder, and its parent node is reloaded toward it. Calls
    ''' from other threads are sent to the UI thread; the delegate carries only the two strings, so
    ''' such calls run with blnGetAll False.
    ''' </summary>
    Public Overridable Sub UpdateTreeview(ByVal NewPath As String, Optional ByVal OldPath As String = "", Optional ByVal blnGetAll As Boolean = False)
        Dim UpdateLV As UpdateLVItemCallBack
        If Me.InvokeRequired Then
            UpdateLV = AddressOf UpdateTreeview
            Me.Invoke(UpdateLV, New Object() {NewPath, OldPath})
        Else
            If OldPath <> "" Then
                Dim nodes() As System.Windows.Forms.TreeNode
                Dim n As TreeNode
                Dim i As Integer
                nodes = Me.Nodes.Find(OldPath, True)
                ' The upper bound is 0 for one match, above 0 for several and -1 for none;
                ' duplicates under the same root are logged, while the same folder under different
                ' roots is expected.
                i = nodes.GetUpperBound(0)
                If i = 0 Then
                    n = nodes(0)
                ElseIf i > 0 Then
                    If Me.GetRootNode(nodes(0)) Is Me.GetRootNode(nodes(1)) Then
                        gLog.WriteEntry(GetLang("NodeDouble", "Ordner doppelt: ", Me) & OldPath)
                    End If
                Else
                    n = Nothing
                End If
                For Each n In nodes
                    If NewPath <> "" Then 'Pfad Aktualisieren
                        ' Name and Tag must both follow the new path, since later lookups and
                        ' InitSubDir rely on them.
                        n.Name = NewPath
                        n.Tag = NewPath
                        n.Text = IO.Path.GetFileName(NewPath)
                        Me.UpdateNodes(n, OldPath, NewPath)

                        Call UpdateWatchers(OldPath, NewPath)
                        ' Under Option Compare Text this "=" ignores case. When the renamed folder
                        ' is the initial directory, PathChanged is raised and InitialDir follows
                        ' the new path.
                        If OldPath = _InitialDir Then
                            RaiseEvent PathChanged(n, New FolderSelectedEventArgs(NewPath))
                            _InitialDir = NewPath
                        End If
                    Else 'Pfad löschen
                        Call UpdateWatchers(OldPath, NewPath)
                        n.Remove()
                    End If
                Next
            Else
                Dim pathname As String = IO.Path.GetDirectoryName(NewPath)
                Dim nodes() As System.Windows.Forms.TreeNode
                Dim node As TreeNode
                Dim i As Integer
                nodes = Me.Nodes.Find(pathname, True)
                ' Falls back one level: for a new "C:\A\B\C" with no node for "C:\A\B", the node
                ' for "C:\A" is reloaded instead; if both are missing nothing changes.
                If nodes.GetUpperBound(0) = -1 AndAlso Not String.IsNullOrEmpty(pathname) Then
                    pathname = IO.Path.GetDirectoryName(pathname)
                    nodes = Me.Nodes.Find(pathname, True)
                End If

                i = nodes.GetUpperBound(0)
                If i = 0 Then
                    node = nodes(0)
                ElseIf i > 0 Then
                    If Me.GetRootNode(nodes(0)) Is Me.GetRootNode(nodes(1)) Then
                        gLog.WriteEntry(GetLang("NodeDouble", "Ordner doppelt: ", Me) & pathname)
                    End If
                Else
                    node = Nothing
                End If
                For Each node In nodes
                    ' NewPath is passed as InitDir, so the reload descends toward the new folder
                    ' and sets _SelNode if it reaches it, without changing SelectedNode.
                    Me.InitSubDir(node, Me.GetRootNode(node), , blnGetAll, NewPath)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes every node with this path, after watchers for it have been released through
    ''' UpdateWatchers with an empty new path; duplicates under one root also show a message box.
    ''' </summary>
    Public Sub DeleteTVItem(ByVal path As String)
        Dim nodes() As TreeNode
        Dim n As TreeNode
        If Me.InvokeRequired Then
            Dim setdel As New SetTextCallback(AddressOf DeleteTVItem)
            Me.Invoke(setdel, New Object() {path})
        Else

            nodes = Me.Nodes.Find(path, True)
            Dim i As Integer = nodes.GetUpperBound(0)
            If i = 0 Then
                n = nodes(0)
            ElseIf i > 0 Then
                If Me.GetRootNode(nodes(0)) Is Me.GetRootNode(nodes(1)) Then
                    MsgBox(GetLang("NodeDouble", "Ordner doppelt: ", Me) & path)
                    gLog.WriteEntry(GetLang("NodeDouble", "Ordner doppelt: ", Me) & path)
                End If
            Else
                n = Nothing
            End If

            Call UpdateWatchers(path, "")
            For Each n In nodes
                n.Remove()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rewrites Tag and Name of every descendant by replacing OldPath with NewPath, e.g. "C:\A\X"
    ''' becomes "C:\B\X", and moves each watcher to its new key. Replace is case-sensitive and
    ''' replaces every occurrence; each child must carry a string Tag. PathChanged is raised for a
    ''' descendant that was InitialDir, but InitialDir itself is not changed here.
    ''' </summary>
    Private Sub UpdateNodes(ByVal n As TreeNode, ByVal OldPath As String, ByVal NewPath As String)
        Dim Path As String
        Dim NodeName As String
        For Each c As TreeNode In n.Nodes
            Path = DirectCast(c.Tag, String)
            Path = Path.Replace(OldPath, NewPath)
            c.Tag = Path
            NodeName = c.Name
            c.Name = c.Name.Replace(OldPath, NewPath)

            Me.UpdateWatcher(NodeName, c.Name)
            Me.UpdateNodes(c, OldPath, NewPath)
            If NodeName = _InitialDir Then
                RaiseEvent PathChanged(c, New FolderSelectedEventArgs(c.Name))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Root nodes and drive roots cannot be renamed; GetDirectoryRoot("C:\") returns "C:\", which
    ''' is how a drive root is detected.
    ''' </summary>
    Private Sub clsTVBeforeLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles Me.BeforeLabelEdit
        If e.Node Is Me._tvComputer OrElse _
            e.Node Is Me._tvDesktop OrElse e.Node Is Me._tvPersonal OrElse _
            e.Node Is Me._tvNetwork OrElse IO.Directory.GetDirectoryRoot(e.Node.Name) = e.Node.Name Then
            e.CancelEdit = True
        End If
    End Sub
    ''' <summary>
    ''' Optionally switches the global language first, then reapplies texts to this control and to
    ''' the copy/move menu.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "")
        If Not Language = "" Then
            ClsGlobal.Language(True) = Language
        End If
        ClsGlobal.InitLang(Me, 0, "")
        InitCmnu(Me.cmnuCopyMove, Me.Name)
    End Sub
    ''' <summary>
    ''' Opens a node the drag pointer rests on. The first tick only moves the count from 0 to 1.
    ''' Later ticks count while the hovered node is still the drag-over node, and at a count of 9
    ''' the first child is made visible, which expands the node. A node change or a missing node
    ''' stops the timer and resets the count.
    ''' </summary>
    Private Sub TimerTVHover_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTVHover.Tick
        gStatus = "clsFolderTreeview.TimerTVHover_Tick Start"

        If Me.mHovercount = 0 Then
            Me.mHovercount += 1
        ElseIf Me.mHovercount >= 1 Then
            If Me.mHoverNode IsNot Nothing AndAlso Me.mDragOverNode IsNot Nothing Then
                If Me.mHoverNode Is Me.mDragOverNode Then
                    Me.mHovercount += 1
                    If Me.mHovercount > 8 Then
                        If Me.mHoverNode.FirstNode IsNot Nothing Then
                            Me.mHoverNode.FirstNode.EnsureVisible()
                            Me.mHovercount = 0
                            Me.TimerTVHover.Enabled = False
                        End If
                    End If
                Else
                    Me.mHoverNode = Nothing
                    Me.TimerTVHover.Enabled = False
                    Me.mHovercount = 0
                End If
            Else
                Me.TimerTVHover.Enabled = False
                Me.mHoverNode = Nothing
                Me.mHovercount = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' While the drag pointer is in an edge zone, each tick sends message 277 to this control, with
    ''' wParam 0 near the top edge and 1 near the bottom edge.
    ''' </summary>
    Private Sub TimerTVScroll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTVScroll.Tick
        gStatus = "clsFolderTreeview.TimerTVScroll_Tick Start"
        If m_iScrollDir = -1 Then
            SendMessage(Me.Handle, 277, 0, 1)
        ElseIf m_iScrollDir = 1 Then
            SendMessage(Me.Handle, 277, 1, 1)
        End If
    End Sub
    ''' <summary>
    ''' Drags the folder as FileDrop data. DoDragDrop blocks until the drop ends, and blnDropped is
    ''' cleared before it so only a drop handled by clsTVDragDrop counts. DeleteFiles is raised only
    ''' for a Move whose source folder still exists afterwards.
    ''' </summary>
    Protected Overridable Sub clsTVItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles Me.ItemDrag
        Dim node As TreeNode = CType(e.Item, TreeNode)
        Dim fdl(0) As String
        gStatus = "clsFolderTreeview.clsTVItemDrag Start"
        If e.Item IsNot Nothing Then
            Try
                fdl(0) = node.Name
                If fdl.Length > 0 Then
                    gStatus = "clsFolderTreeview.clsTVItemDrag DoDragDrop Files: " & fdl.Length
                    Dim obj As New DataObject(DataFormats.FileDrop, fdl)
                    blnDropped = False
                    Dim effect As DragDropEffects = Me.DoDragDrop(obj, DragDropEffects.Copy Or DragDropEffects.Move)
                    gStatus = "clsFolderTreeview.clsTVItemDrag DoDragDrop Effect: " & [Enum].GetName(effect.GetType, effect)
                    If (Not Me.HighlightedNode Is Nothing) Then Me.HighlightedNode.BackColor = Color.White
                    If blnDropped AndAlso effect = DragDropEffects.Move AndAlso DirectoryExists(fdl(0)) Then
                        RaiseEvent DeleteFiles(node, New DeleteFilesEventArgs(fdl))
                    End If
                End If
            Catch ex As Exception
                HandleError(ex, "clsFolderTreeview.clsTVItemDrag")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Leaving the control stops auto-scrolling and removes the red highlight.
    ''' </summary>
    Private Sub clsTVDragLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DragLeave
        Me.m_iScrollDir = 0
        Me.TimerTVScroll.Enabled = False
        If (Not Me.HighlightedNode Is Nothing) Then Me.HighlightedNode.BackColor = Color.White
    End Sub
    ''' <summary>
    ''' Accepts file or bitmap data and offers both Copy and Move. The rest runs only when the node
    ''' under the pointer changes: it moves the highlight, starts scrolling within 10 pixels of an
    ''' edge, and starts the hover timer for a collapsed node. With a client height of 300, Y = 295
    ''' gives 305 &gt; 300, so scrolling goes down.
    ''' </summary>
    Protected Overridable Sub clsTVDragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        Try
            gStatus = "clsFolderTreeview.clsTVDragOver Start"
            gStatus = "clsFolderTreeview.clsTVDragOver GetDataPresent"
            If e.Effect = (DragDropEffects.Copy Or DragDropEffects.Move) OrElse _
                e.Data.GetDataPresent(DataFormats.FileDrop, True) OrElse _
                e.Data.GetDataPresent(DataFormats.Bitmap, True) Then
                e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                Dim trv As ClsFolderTreeview = CType(sender, ClsFolderTreeview)
                Dim ptLoc As Point
                ptLoc = trv.PointToClient(New Point(e.X, e.Y))
                Dim TargetNode As TreeNode
                TargetNode = trv.HitTest(ptLoc).Node
                If TargetNode IsNot Me.mDragOverNode Then
                    If (Not Me.HighlightedNode Is Nothing) Then Me.HighlightedNode.BackColor = Color.White
                    If TargetNode IsNot Nothing Then
                        TargetNode.BackColor = Color.Red
                        Me.HighlightedNode = TargetNode
                    End If
                    If (ptLoc.Y + 10 > Me.ClientRectangle.Height) Then
                        Me.m_iScrollDir = 1
                        Me.TimerTVScroll.Enabled = True
                    ElseIf ptLoc.Y < Me.ClientRectangle.Top + 10 Then
                        Me.m_iScrollDir = -1
                        Me.TimerTVScroll.Enabled = True
                    Else
                        Me.TimerTVScroll.Enabled = False
                    End If
                    gStatus = "clsFolderTreeview.clsTVDragOver GetNodeAt"
                    TargetNode = trv.GetNodeAt(ptLoc)
                    Me.mDragOverNode = TargetNode
                    If TargetNode IsNot Nothing Then
                        ' The hover timer starts only for a node whose first child is hidden, so
                        ' it is collapsed, and which is not already being hovered.
                        If TargetNode.FirstNode IsNot Nothing AndAlso Not TargetNode.FirstNode.IsVisible And Not Me.mHoverNode Is TargetNode Then
                            Me.mHovercount = 0
                            Me.mHoverNode = TargetNode
                            Me.TimerTVHover.Enabled = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            HandleError(ex, "clsFolderTreeview.clsTVDragOver")
        End Try
    End Sub
    ''' <summary>
    ''' Shows the copy/move menu at the drop point and pumps messages until a menu item sets
    ''' CopyMove, shutdown starts, or 10 seconds have passed since the drop began. Files are handled
    ''' first; bitmap data is offered only if no file operation succeeded. blnDropped tells
    ''' clsTVItemDrag that the drop landed here.
    ''' </summary>
    Protected Overridable Sub clsTVDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        gStatus = "clsFolderTreeview.clsTVDragDrop Start"
        Try
            Dim node As TreeNode = Me.HitTest(Me.PointToClient(New Point(e.X, e.Y))).Node
            Dim start As Double = DateAndTime.Timer
            Dim blnCopied As Boolean = False
            blnDropped = True
            m_iScrollDir = 0
            TimerTVScroll.Enabled = False
            If Not node Is Nothing Then
                gStatus = "clsFolderTreeview.clsTVDragDrop GetDataPresent"
                If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
                    ' The target folder is the Name of the node under the pointer.
                    Dim fdl() As String = CType(e.Data.GetData(DataFormats.FileDrop, True), String()), ev As CopyOrMoveFilesEventArgs
                    If fdl.Length > 0 Then
                        Dim Path As String = node.Name

                        CopyMove = enumCopyMove.None
                        cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
                        Do Until CopyMove <> enumCopyMove.None
                            DoEvents(0)
                            If gShutdown Then Exit Sub
                            If DateAndTime.Timer - start > 10 Then
                                Exit Do
                            End If
                        Loop
                        ev = New CopyOrMoveFilesEventArgs(fdl, CopyMove, Path)
                        ' A timeout leaves CopyMove at None and Cancel also falls to Case Else, so
                        ' both end with no effect and no event.
                        Select Case CopyMove
                            Case enumCopyMove.Copy
                                RaiseEvent CopyOrMoveFiles(node, ev)
                                If ev.CopySuccessful Then
                                    e.Effect = DragDropEffects.Copy
                                    blnCopied = True
                                Else
                                    e.Effect = DragDropEffects.None
                                End If
                            Case enumCopyMove.Move
                                RaiseEvent CopyOrMoveFiles(node, ev)
                                If ev.CopySuccessful Then
                                    e.Effect = DragDropEffects.Move
                                    blnCopied = True
                                Else
                                    e.Effect = DragDropEffects.None
                                End If
                            Case Else
                                e.Effect = DragDropEffects.None
                        End Select
                    End If
                End If
                ' The second prompt shares the same 10 seconds from the drop start: if the file
                ' prompt took 4 seconds, this one has about 6.
                If Not blnCopied AndAlso e.Data.GetDataPresent(DataFormats.Bitmap) Then
                    Dim bmpData As System.Drawing.Image
                    bmpData = CType(e.Data.GetData(DataFormats.Bitmap, True), System.Drawing.Image)
                    If bmpData IsNot Nothing AndAlso bmpData.Width > 0 AndAlso bmpData.Height > 0 Then
                        Dim Path As String = node.Name

                        CopyMove = enumCopyMove.None
                        cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
                        Do Until CopyMove <> enumCopyMove.None
                            DoEvents(0)
                            If gShutdown Then Exit Sub
                            If DateAndTime.Timer - start > 10 Then
                                Exit Do
                            End If
                        Loop
                        Dim ev As New ImgDroppedEventArgs(bmpData, CopyMove, Path)
                        Select Case CopyMove
                            Case enumCopyMove.Copy
                                RaiseEvent DropImage(node, ev)
                                If ev.InsertSuccessful Then
                                    e.Effect = DragDropEffects.Copy
                                Else
                                    e.Effect = DragDropEffects.None
                                End If
                            Case enumCopyMove.Move
                                RaiseEvent DropImage(node, ev)
                                If ev.InsertSuccessful Then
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
            ' The highlight is cleared after every drop, whatever the outcome.
            If (Not Me.HighlightedNode Is Nothing) Then Me.HighlightedNode.BackColor = Color.White
        Catch ex As Exception
            HandleError(ex, "clsFolderTreeview.clsTVDragDrop")
        End Try
    End Sub
    ''' <summary>
    ''' These menu handlers set the CopyMove value that the wait loops in clsTVDragDrop poll.
    ''' </summary>
    Private Sub cmnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCopy.Click
        CopyMove = enumCopyMove.Copy
    End Sub
    Private Sub cmnuMove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuMove.Click
        CopyMove = enumCopyMove.Move
    End Sub
    Private Sub cmnuCopyMoveCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCopyMoveCancel.Click
        CopyMove = enumCopyMove.Cancel
    End Sub
#End Region
    ''' <summary>
    ''' _MouseButton starts as Left, so BeforeSelect treats selections made with action Unknown as
    ''' left clicks.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._MouseButton = MouseButtons.Left
    End Sub
    ''' <summary>
    ''' Clicking the Network node adds the path returned by clsNetwork.GetNetworkFolders as a child,
    ''' once per path, and loads its first level.
    ''' </summary>
    Protected Overridable Sub ClsFolderTreeview_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles Me.NodeMouseClick
        Dim n As TreeNode
        gStatus = "ClsFolderTreeview_NodeMouseClick Start"
        If e.Node Is Me._tvNetwork Then
            Dim path As String = clsNetwork.GetNetworkFolders("")
            If Not String.IsNullOrEmpty(path) And DirectoryExists(path) Then
                If Me._tvNetwork.Nodes(path) Is Nothing Then
                    n = Me._tvNetwork.Nodes.Add(path, IO.Path.GetFileName(path))
                    n.Tag = path
                    n.Name = path
                    n.ImageKey = "NETWORK"
                    n.SelectedImageKey = "NETWORK"
                    Me.InitSubDir(n, e.Node, , , , True)
                    n.EnsureVisible()
                End If
            End If
        ElseIf e.Button = MouseButtons.Right Then
        End If
    End Sub

    ''' <summary>
    ''' Raises FolderSelected for a newly chosen existing folder and lets the handler cancel the
    ''' selection. It returns early for the current _SelNode or while events are suppressed. A node
    ''' whose path does not exist, such as the Network root, neither raises the event nor becomes
    ''' _SelNode.
    ''' </summary>
    Protected Overridable Sub ClsFolderTreeview_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeSelect
        'ClassName.MethodPath.MethodName
        gStatus = "clsFolderTreeview.clsTVBeforeSelect Start"
        If e.Node Is Nothing Then Exit Sub
        If e.Node Is Me._SelNode Then Exit Sub
        If Me._blnDontRaiseEvents Then
            Exit Sub
        End If
        If (Not Me.HighlightedNode Is Nothing) Then Me.HighlightedNode.BackColor = Color.White

        Dim Path As String
        Dim AllowSelect As Boolean = True
        Dim ev As FolderSelectedEventArgs
        Path = e.Node.Name
        ' Moves the edit menu items into the active context menu before handlers see the new
        ' folder.
        Me.ClsFolderTreeview_Enter(sender, e)
        gStatus = "clsFolderTreeview.clsTVBeforeSelect Raise evend FolderSelected path " & Path
        ' An Unknown action counts only when _MouseButton is Left; otherwise nothing is raised and
        ' _MouseButton is reset to Left.
        If (e.Action = TreeViewAction.Unknown AndAlso Me._MouseButton = MouseButtons.Left) OrElse _
        e.Action <> TreeViewAction.Unknown Then
            If DirectoryExists(Path) Then
                ev = New FolderSelectedEventArgs(Path)
                RaiseEvent FolderSelected(sender, ev)
                If ev.Cancel Then
                    e.Cancel = True
                Else
                    Me._SelNode = e.Node
                End If
            End If
        Else
            Me._MouseButton = MouseButtons.Left
        End If
        gStatus = "clsFolderTreeview.clsTVBeforeSelect Finished"

    End Sub

    ''' <summary>
    ''' Marks the focus loss that GotFocus uses to re-run the selection.
    ''' </summary>
    Private Sub ClsFolderTreeview_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        _blnLostFocus = True
    End Sub

    ''' <summary>
    ''' Unless the global flag forbids it, focus returning after a loss, with IsDrawing at or below
    ''' zero, or arriving for the first time clears _SelNode so BeforeSelect is not skipped, and
    ''' starts tGotFocusSelect.
    ''' </summary>
    Private Sub ClsFolderTreeview_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        If gblnDontSelectFocus Then
        ElseIf (IsDrawing <= 0 AndAlso Me._blnLostFocus) OrElse Me._blnFirstFocus Then
            Me._blnLostFocus = False
            Me._blnFirstFocus = False
            Me._SelNode = Nothing
            Me.tGotFocusSelect.Start()
        End If
    End Sub


    ''' <summary>
    ''' Moves the edit menu items into a context menu: into this control's own empty menu when it is
    ''' already the active one, otherwise into the previously active menu; then makes this control's
    ''' menu active. Adding a ToolStripItem to another collection removes it from its old owner, so
    ''' each loop ends once the drop-down is empty.
    ''' </summary>
    Protected Sub ClsFolderTreeview_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Enter
        If Me._EditMenu IsNot Nothing AndAlso Me.ContextMenuStrip IsNot Nothing Then
            If Me.ContextMenuStrip.Items.Count = 0 AndAlso SelectedContextMenu Is Me.ContextMenuStrip Then
                Dim tmp As ToolStripItem
                Do While Me._EditMenu.DropDownItems.Count > 0
                    tmp = Me._EditMenu.DropDownItems.Item(0)
                    Me.ContextMenuStrip.Items.Add(tmp)
                Loop
            Else
                If SelectedContextMenu IsNot Nothing Then
                    Dim tmp As ToolStripItem
                    Do While Me._EditMenu.DropDownItems.Count > 0
                        tmp = Me._EditMenu.DropDownItems.Item(0)
                        SelectedContextMenu.Items.Add(tmp)
                    Loop
                End If
            End If
            SelectedContextMenu = Me.ContextMenuStrip
        End If
    End Sub

    ''' <summary>
    ''' Any mouse button selects the node under the pointer at once, so a right click also selects,
    ''' through BeforeSelect, before a context menu opens.
    ''' </summary>
    Private Sub ClsFolderTreeview_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        gStatus = "clsFolderTreeview.ClsFolderTreeview_MouseDown Start"
        Dim n As TreeNode = Me.GetNodeAt(e.Location)
        If n IsNot Nothing Then
            gStatus = "clsFolderTreeview.ClsFolderTreeview_MouseDown SelNode: " & n.Name
            Me.SelectedNode = n
        End If
    End Sub

    ''' <summary>
    ''' Stopping first makes each start give one tick; BeforeSelect then runs with action Unknown,
    ''' so FolderSelected is raised again for the current node when _MouseButton is Left.
    ''' </summary>
    Private Sub tGotFocusSelect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tGotFocusSelect.Tick
        tGotFocusSelect.Stop()
        Me.ClsFolderTreeview_BeforeSelect(sender, New TreeViewCancelEventArgs(Me.SelectedNode, False, TreeViewAction.Unknown))
    End Sub

End Class
