Imports System.IO
Imports System.Drawing.Imaging

''' <summary>
''' The file jobs of the main window (drag and drop with the copy/move menu, delete to backup,
''' cut and paste, rename, clear undo), each with its undo, run through frmMain's own handlers on
''' pictures in a folder of their own.
''' </summary>
Partial Public Class MainFoldersTests
    Private Shared ReadOnly Files As String = Path.Combine(Path.GetDirectoryName(GetType(MainFoldersTests).Assembly.Location), "mainfiles")
    Private Shared _filesMade As Boolean

    ''' <summary>Loads a fresh folder with x.jpg, y.jpg and an empty subfolder "to".</summary>
    Private Shared Sub LoadFiles()
        Main()
        Load(Dir)
        ' The folders stay from one test to the next (the tree keeps their nodes); only the files go.
        If Not _filesMade AndAlso Directory.Exists(Files) Then Directory.Delete(Files, True)
        _filesMade = True
        Directory.CreateDirectory(Path.Combine(Files, "to"))
        For Each f As String In Directory.GetFiles(Files, "*", SearchOption.AllDirectories)
            File.Delete(f)
        Next
        For Each n As String In {"x.jpg", "y.jpg"}
            Using b As New Bitmap(40, 30)
                b.Save(Path.Combine(Files, n), ImageFormat.Jpeg)
            End Using
        Next
        Load(Path.Combine(Files, "to"))
        Load(Files)
        Pump(500)
        Undo.Clear()
        Redo.Clear()
        GetType(Control).GetMethod("OnEnter", Flags).Invoke(Lv, New Object() {EventArgs.Empty})
    End Sub

    Private Shared Sub SelectOnly(ByVal file As String)
        Lv.SelectedItems.Clear()
        Lv.Items(file).Selected = True
        Pump(300)
    End Sub

    ''' <summary>Cuts the file alone, and pastes it into the folder "to" as the list gets the focus there.</summary>
    Private Shared Sub CutAndPasteIntoTo(ByVal file As String)
        SelectOnly(file)
        Click("CutToolStripMenuItem_Click")
        Load(Path.Combine(Files, "to"))
        GetType(Control).GetMethod("OnEnter", Flags).Invoke(Lv, New Object() {EventArgs.Empty})
        Click("PasteToolStripMenuItem_Click")
    End Sub

    Private Shared Sub UndoRedo(ByVal name As String)
        _main.GetType.GetMethod(name, Flags).Invoke(_main, New Object() {_main, EventArgs.Empty})
        Pump(800)
    End Sub

    <Fact>
    Public Sub DragPictureOntoFolder_MoveFromTheMenu_MovesIt_UndoAndRedo()
        LoadFiles()
        Dim x As String = Path.Combine(Files, "x.jpg"), moved As String = Path.Combine(Files, "to", "x.jpg")
        Dim tv As clsFolderTreeview.ClsFolderTreeview = CType(Mb(_main, "clsTV"), clsFolderTreeview.ClsFolderTreeview)
        Dim menu As ContextMenuStrip = CType(Mb(tv, "cmnuCopyMove"), ContextMenuStrip)
        Dim pick As EventHandler = Sub() menu.Items(1).PerformClick()
        AddHandler menu.Opened, pick
        Try
            ' The tree is loaded afresh on the target, as frmMain does for a folder it lacks.
            tv.LoadTree(Path.Combine(Files, "to"))
            Load(Files)
            Dim node As TreeNode = tv.Nodes.Find(Path.Combine(Files, "to"), True).Single()
            ' Expanded first: hovering over a folder's placeholder child makes Mono's
            ' TreeNode.EnsureVisible throw when the expansion replaces it.
            node.Expand()
            node.EnsureVisible()
            Lv.Items(x).EnsureVisible()
            Pump(300)
            Dim item As Rectangle = Lv.Items(x).Bounds
            Dim p1 As Point = Lv.PointToScreen(New Point(item.X + item.Width \ 2, item.Y + item.Height \ 2))
            Dim p2 As Point = tv.PointToScreen(New Point(node.Bounds.X + 5, node.Bounds.Y + 5))
            ' A real drag under X from the picture to the folder node (tried again when X lost it).
            For attempt As Integer = 1 To 3
                If File.Exists(moved) Then Exit For
                _main.Activate()
                Dim args As String = String.Format("mousemove {0} {1} sleep 0.3 mousedown 1 sleep 0.3", p1.X, p1.Y)
                For i As Integer = 1 To 6
                    args &= String.Format(" mousemove {0} {1} sleep 0.1", p1.X - 5 * i, p1.Y - 3 * i)
                Next
                args &= String.Format(" mousemove {0} {1} sleep 0.5 mousemove {2} {3} sleep 0.5 mouseup 1", p2.X + 2, p2.Y + 1, p2.X, p2.Y)
                Dim p = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False})
                Dim t0 As Date = Now
                While Not File.Exists(moved) AndAlso (Now - t0).TotalSeconds < 10
                    Pump(20)
                End While
                p.WaitForExit()
                Pump(500)
            Next
        Finally
            RemoveHandler menu.Opened, pick
        End Try
        Assert.True(File.Exists(moved))
        Assert.False(File.Exists(x))
        Assert.Equal(clsUndo.EnumActionType.Move, Undo(Undo.Count - 1).ActionType)
        UndoRedo("UndoToolStripMenuItem_Click")
        Assert.True(File.Exists(x))
        Assert.False(File.Exists(moved))
        UndoRedo("RedoToolStripMenuItem_Click")
        Assert.True(File.Exists(moved))
        Assert.False(File.Exists(x))
    End Sub

    <Fact>
    Public Sub DeleteToBackup_RenamesThePictureToItsBackup_UndoRestoresIt()
        LoadFiles()
        Dim y As String = Path.Combine(Files, "y.jpg")
        SelectOnly(y)
        ' The class's dialog timer presses the Yes button of the delete question.
        CType(Mb(Mb(_main, "_dlgYesNoAlways"), "btnYes"), Button).DialogResult = DialogResult.Yes
        Click("mnuDelete_Click")
        Assert.False(File.Exists(y))
        Assert.True(File.Exists(y & ".~BAK0"))
        Assert.Equal(clsUndo.EnumActionType.Delete, Undo(Undo.Count - 1).ActionType)
        UndoRedo("UndoToolStripMenuItem_Click")
        Assert.True(File.Exists(y))
        Assert.False(File.Exists(y & ".~BAK0"))
    End Sub

    <Fact>
    Public Sub CutAndPaste_MovesThePictureOutOfItsFolder_UndoMovesItBack()
        LoadFiles()
        Dim x As String = Path.Combine(Files, "x.jpg"), pasted As String = Path.Combine(Files, "to", "x.jpg")
        CutAndPasteIntoTo(x)
        Assert.True(File.Exists(pasted))
        Assert.False(File.Exists(x))
        UndoRedo("UndoToolStripMenuItem_Click")
        Assert.True(File.Exists(x))
        Assert.False(File.Exists(pasted))
    End Sub

    <Fact>
    Public Sub CutAndPaste_PictureWithAnAtSignInItsName_MovesIt()
        LoadFiles()
        Dim at As String = Path.Combine(Files, "me@home.jpg"), pasted As String = Path.Combine(Files, "to", "me@home.jpg")
        File.Copy(Path.Combine(Files, "x.jpg"), at)
        Load(Path.Combine(Files, "to"))
        Load(Files)
        ' Its thumbnail is drawn: the local path is not taken for a server address.
        WaitIdle(Now.AddSeconds(10))
        Assert.True(Lv.Items(at).ImageIndex > 2, "no thumbnail")
        CutAndPasteIntoTo(at)
        Assert.True(File.Exists(pasted))
        Assert.False(File.Exists(at))
    End Sub

    ''' <summary>Renames as the list's label edit ends with Return, whose line break Mono's ListView hands over in the
    ''' label (the viewer joins its rename the same way).</summary>
    <Fact>
    Public Sub Rename_RenamesTheFile_UndoRestoresTheOldName()
        LoadFiles()
        Dim y As String = Path.Combine(Files, "y.jpg"), renamed As String = Path.Combine(Files, "n.jpg")
        Lv.ucPictureListview_AfterLabelEdit(Lv, New LabelEditEventArgs(Lv.Items(y).Index, "n." & vbLf & "jpg"))
        Pump(300)
        Assert.True(File.Exists(renamed))
        Assert.False(File.Exists(y))
        UndoRedo("UndoToolStripMenuItem_Click")
        Assert.True(File.Exists(y))
        Assert.False(File.Exists(renamed))
    End Sub

    ''' <summary>Clear undo drops the unsaved edits, and their undo entries, outside the shown folder.</summary>
    <Fact>
    Public Sub ClearUndo_DropsUnsavedEditsOfOtherFolders()
        LoadFiles()
        Dim item As ListViewItem = Lv.Items(Path.Combine(Files, "y.jpg"))
        ' An edit held in memory, as the viewer's crop leaves it.
        AddToUndo(item.Name, "", "Crop", clsUndo.EnumActionType.Crop, item, item.Name, Nothing, False, Nothing, "")
        clsGrafics.SetLVItemProps(item, New Bitmap(20, 10), New Size(20, 10), 0, Nothing, -1, False, False)
        Lv.colUnsavedItems.Add(New clsCol.CheckedItem(item, Nothing, Nothing))
        Load(Path.Combine(Files, "to"))
        Click("mnuClearUndo_Click")
        Assert.Equal(0, Lv.colUnsavedItems.Count)
        Assert.Equal(0, Undo.Count)
        Assert.True(File.Exists(item.Name))
    End Sub

    ''' <summary>File > Exit while another program writes a file in the folder above the shown one: the folder tree's
    ''' watcher events that wait for the file, aborted as Mono ends their threads at exit or going on after it, log
    ''' no error (an error box each).</summary>
    <Fact>
    Public Sub Exit_WhileAFileAboveIsWritten_WaitingWatcherEventsEndWithoutErrors()
        LoadFiles()
        Dim errors As New StringWriter
        Dim listener As New TextWriterTraceListener(errors)
        gLog.TraceSource.Listeners.Add(listener)
        Dim waiting As New List(Of Threading.Thread)
        Using writer As New FileStream(Path.Combine(Dir, "busy.txt"), FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
            For i As Integer = 1 To 2 * gmaxThreadCount + 8
                waiting.Add(New Threading.Thread(Sub() Run(_main, "FSWatcher_Created", New FileSystemWatcher(Dir), New FileSystemEventArgs(WatcherChangeTypes.Created, Dir, "busy.txt"))))
                waiting.Last.Start()
            Next
            Pump(500)
            gShutdown = True
            gNoMsgBox = True
            Try
                For Each t As Threading.Thread In waiting.Take(waiting.Count - 2)
                    t.Abort()
                Next
                For Each t As Threading.Thread In waiting
                    t.Join()
                Next
            Finally
                gShutdown = False
                gNoMsgBox = False
                gLog.TraceSource.Listeners.Remove(listener)
            End Try
        End Using
        File.Delete(Path.Combine(Dir, "busy.txt"))
        Assert.DoesNotContain("SemaphoreFullException", errors.ToString)
    End Sub
End Class
