' Drives the main window's folder, history, sort, view, menu, undo, copy and check handlers on a
' test folder, then asserts on the list and the file system. Main builds "mainfolders" next to the
' test assembly with a.jpg, b.jpg and sub/c.jpg. It sets the application's command line to that
' folder's name with a trailing separator, relative to its parent, and starts the window once;
' later calls return the same _main. Tests change the list through Load, Open and Click, each of
' which first waits in WaitIdle for drawing and loading to stop, so they share one window and its
' folder state.
Imports System.IO
Imports System.Drawing.Imaging

''' <summary>
''' The folder, file, check/select and view jobs of the main window, run through frmMain's own
''' handlers on the running window under Xvfb. The window is started once, as My.Application
''' starts it; the licence dialog is accepted through its Yes button.
''' </summary>
Public Class MainFoldersTests
    Implements IClassFixture(Of EndOfRun)
    ''' <summary>
    ''' Main deletes and rebuilds this folder before the window starts.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetDirectoryName(GetType(MainFoldersTests).Assembly.Location), "mainfolders")

    Private Shared Sub Click(ByVal name As String)
        ' Waits up to 5 seconds for the list to go idle, so the handler does not run during a
        ' load.
        WaitIdle(Now.AddSeconds(5))
        MainHost.Click(_main, name)
        Pump(400)
    End Sub

    ''' <summary>Waits until the list draws no thumbnails and loads nothing, or until t.</summary>
    Private Shared Sub WaitIdle(ByVal t As Date)
        ' Returns at the deadline even if the list is still busy; callers such as Load check the
        ' result themselves.
        Do While (LibBrabeTro.clsGrafics.IsDrawing > 0 OrElse Lv.isLoading) AndAlso Now < t
            Pump(50)
        Loop
    End Sub

    ''' <summary>LoadListView skips a load while thumbnails are drawn, so it waits for them.</summary>
    Private Shared Sub Load(ByVal folder As String)
        ' One 10-second deadline covers every retry. If a call is skipped while thumbnails are
        ' drawn, the loop calls again until the list's path equals the folder. Past the deadline
        ' it leaves without failing, and a later assertion catches a wrong folder.
        Dim t As Date = Now.AddSeconds(10)
        Do
            WaitIdle(t)
            Run(Main(), "LoadListView", folder)
            Pump(300)
        Loop Until Lv.path = folder OrElse Now > t
    End Sub

    ''' <summary>Opens a folder as a double click on it in the list does.</summary>
    Private Shared Sub Open(ByVal folder As String)
        WaitIdle(Now.AddSeconds(5))
        ' Raises the list's folder-select event with the folder, the same route as the list's
        ' double click.
        Run(_main, "Listview_SelectFolder", Lv, New PictureListView.ucPictureListview.SelectFolderEventArgs(folder))
        Pump(800)
    End Sub

    Private Shared Function FindYes(ByVal c As Control) As Button
        Return FindButton(c, DialogResult.Yes)
    End Function

    Private Shared Function Lv() As PictureListView.ucPictureListview
        ' Goes through Main() on each call, so using Lv also starts the window if needed.
        Return CType(Mb(Main(), "Listview"), PictureListView.ucPictureListview)
    End Function

    ''' <summary>What the window showed right after its start: title and the list's folder.</summary>
    Private Shared Started As String

    ''' <summary>Starts the main window once on a folder with two pictures and a subfolder, given as its command line
    ''' from the folder above it, with a trailing separator ("mainfolders/"); only its Yes buttons answer.</summary>
    Private Shared Function Main() As BrabeTro.frmMain
        ' The window is started once; every later call returns the cached form.
        If _main IsNot Nothing Then Return _main
        ' Removes files left from earlier runs, so the list holds exactly two pictures and one
        ' subfolder.
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Directory.CreateDirectory(Path.Combine(Dir, "sub"))
        For Each n As String In {"a.jpg", "b.jpg", Path.Combine("sub", "c.jpg")}
            Using b As New Bitmap(40, 30)
                b.Save(Path.Combine(Dir, n), ImageFormat.Jpeg)
            End Using
        Next
        ' Only Yes is answered, which accepts the licence dialog at start.
        Buttons = {DialogResult.Yes}
        ' The current directory becomes Dir's parent so the relative command line resolves to Dir.
        Directory.SetCurrentDirectory(Path.GetDirectoryName(Dir))
        Dim app As Object = Mb(GetType(BrabeTro.frmMain).Assembly.GetType("BrabeTro.My.MyProject"), "Application")
        ' Sets the application's command line by reflection to the folder name plus the separator,
        ' for example "mainfolders/" on Linux.
        GetType(ApplicationServices.ConsoleApplicationBase).GetProperty("InternalCommandLine", Flags).SetValue(app, New ObjectModel.ReadOnlyCollection(Of String)({Path.GetFileName(Dir) & Path.DirectorySeparatorChar}), Nothing)
        StartMain()
        ' Stored as title and path joined by "|"; the start test expects both to be Dir.
        Started = _main.Text & "|" & Lv.path
        Return _main
    End Function

    ''' <summary>Loads Dir fresh (through the sub folder first, so the list really reloads).</summary>
    Private Shared Sub LoadDir()
        ' Loading the subfolder first makes the list's path differ, so loading Dir does a real
        ' reload.
        Load(Path.Combine(Dir, "sub"))
        Load(Dir)
        Pump(500)
    End Sub

    <Fact>
    Public Sub Start_FolderGivenRelativeWithTrailingSeparator_ShowsTheFolder_DoubleClickOpensItsSubfolder()
        Main()
        ' Both title and path are Dir, so the trailing separator of the command line is not kept.
        Assert.Equal(Dir & "|" & Dir, Started)
        Open(Path.Combine(Dir, "sub"))
        Dim opened As String = Lv.path
        ' Goes back to Dir before asserting, so a failure does not leave the list in the
        ' subfolder.
        Load(Dir)
        Assert.Equal(Path.Combine(Dir, "sub"), opened)
    End Sub

    <Fact>
    Public Sub Browse_LoadsFolderWithSubfolder_BackForwardAndUpFollowTheHistory()
        LoadDir()
        ' Three items: a.jpg, b.jpg and the folder "sub".
        Assert.Equal(3, Lv.Items.Count)
        Open(Dir)
        Open(Path.Combine(Dir, "sub"))
        Assert.Equal(Path.Combine(Dir, "sub"), Lv.path)
        ' Back returns to the folder opened before "sub".
        Click("BackToolStripButton_Click")
        Pump(800)
        Assert.Equal(Dir, Lv.path)
        Click("ForwardToolStripButton_Click")
        Pump(800)
        Assert.Equal(Path.Combine(Dir, "sub"), Lv.path)
        Click("btnDirUp_Click")
        Pump(800)
        Assert.Equal(Dir, Lv.path)
    End Sub

    <Fact>
    Public Sub Sort_CyclesAscendingDescendingNone_AndViewSwitchesDetailsAndLargeIcons()
        LoadDir()
        ' Resetting the last sort to None makes the first click ascending and the second
        ' descending.
        Lv.LastSort(0) = SortOrder.None
        Click("mnuSort_Click")
        Assert.Equal(SortOrder.Ascending, Lv.Sorting)
        Click("mnuSort_Click")
        Assert.Equal(SortOrder.Descending, Lv.Sorting)
        ' In descending order by text, "sub" comes before "b.jpg" and "a.jpg".
        Assert.Equal("sub", Lv.Items(0).Text)
        Click("DetailsToolStripMenuItem_Click")
        Assert.Equal(View.Details, Lv.View)
        Click("LargeIconsToolStripMenuItem_Click")
        Assert.Equal(View.LargeIcon, Lv.View)
    End Sub

    <Fact>
    Public Sub ViewMenu_HidesAndShowsToolbarStatusBarAndFolders()
        Main()
        Dim split As SplitContainer = CType(Mb(_main, "SplitContainer"), SplitContainer)
        ' Each toggle runs once to hide and once more below to show again, leaving the window as
        ' it was.
        Click("ToolBarToolStripMenuItem_Click")
        Click("StatusBarToolStripMenuItem_Click")
        Click("FoldersToolStripMenuItem_Click")
        Assert.False(CType(Mb(_main, "ToolStrip"), ToolStrip).Visible)
        Assert.False(CType(Mb(_main, "StatusStrip"), StatusStrip).Visible)
        Assert.True(split.Panel1Collapsed)
        Click("ToolBarToolStripMenuItem_Click")
        Click("StatusBarToolStripMenuItem_Click")
        Click("FoldersToolStripMenuItem_Click")
        Assert.True(CType(Mb(_main, "ToolStrip"), ToolStrip).Visible)
        Assert.True(CType(Mb(_main, "StatusStrip"), StatusStrip).Visible)
        Assert.False(split.Panel1Collapsed)
    End Sub

    <Fact>
    Public Sub ListContextMenu_IsTheEditMenu_SoRenameAndSelectReachTheList()
        LoadDir()
        ' The list's context menu is the edit menu itself.
        Assert.Same(Mb(_main, "cmnuB"), Lv.ContextMenuStrip)
        ' Raising Enter on the list makes it the target, so the edit menu holds the list's items
        ' when it opens.
        GetType(Control).GetMethod("OnEnter", Flags).Invoke(Lv, New Object() {EventArgs.Empty})
        Dim edit As ToolStripMenuItem = CType(Mb(_main, "EditToolStripMenuItem"), ToolStripMenuItem)
        _main.GetType.GetMethod("EditToolStripMenuItem_DropDownOpening", Flags).Invoke(_main, New Object() {edit, EventArgs.Empty})
        Assert.Contains(Mb(_main, "mnuRename"), edit.DropDownItems.Cast(Of Object))
        Assert.Contains(Mb(_main, "SelectAllToolStripMenuItem"), edit.DropDownItems.Cast(Of Object))
    End Sub

    <Fact>
    Public Sub NewFolderUndoAndRedo_MoveTheFolderToItsBackupAndBack()
        LoadDir()
        Undo.Clear()
        Redo.Clear()
        Dim nf As String = Path.Combine(Dir, "new")
        Directory.CreateDirectory(nf)
        ' Records a Create step for the folder. Undo then removes it, leaving one redo step and
        ' nothing left to undo.
        AddToUndo(nf, "", "Erstellen", clsUndo.EnumActionType.Create)
        _main.UndoToolStripMenuItem_Click(_main, EventArgs.Empty)
        Pump(800)
        Assert.False(Directory.Exists(nf))
        Assert.Equal(1, Redo.Count)
        Assert.False(CType(Mb(_main, "UndoToolStripMenuItem"), ToolStripMenuItem).Enabled)
        _main.RedoToolStripMenuItem_Click(_main, EventArgs.Empty)
        Pump(800)
        Assert.True(Directory.Exists(nf))
        Assert.Equal(1, Undo.Count)
        Assert.Equal(0, Redo.Count)
        Directory.Delete(nf)
        Pump(800)
    End Sub

    <Fact>
    Public Sub RenamedFolderUndo_RecordsOneRedoStep_RedoRenamesItAgain()
        LoadDir()
        Undo.Clear()
        Redo.Clear()
        Dim old As String = Path.Combine(Dir, "old"), renamed As String = Path.Combine(Dir, "renamed")
        Directory.CreateDirectory(old)
        ' The rename is recorded from "old" to "renamed" before the move, so undo finds "renamed"
        ' and turns it back into "old".
        AddToUndo(old, renamed, "Umbenennen", clsUndo.EnumActionType.Rename, Nothing, "", Nothing, False, Nothing, "")
        Directory.Move(old, renamed)
        _main.UndoToolStripMenuItem_Click(_main, EventArgs.Empty)
        Pump(800)
        Assert.True(Directory.Exists(old))
        Assert.Equal(1, Redo.Count)
        _main.RedoToolStripMenuItem_Click(_main, EventArgs.Empty)
        Pump(800)
        Assert.True(Directory.Exists(renamed))
        Assert.False(Directory.Exists(old))
        Directory.Delete(renamed)
        Pump(800)
    End Sub

    <Fact>
    Public Sub CopyAndPaste_CopiesThePictureIntoTheOtherFolder_UndoRemovesIt()
        LoadDir()
        Undo.Clear()
        ' The list gets Enter before both copy and paste, so both act on the list.
        GetType(Control).GetMethod("OnEnter", Flags).Invoke(Lv, New Object() {EventArgs.Empty})
        Lv.SelectedItems.Clear()
        Lv.Items(Path.Combine(Dir, "a.jpg")).Selected = True
        Pump(500)
        Click("CopyToolStripMenuItem_Click")
        Assert.True(Clipboard.ContainsFileDropList())
        Load(Path.Combine(Dir, "sub"))
        Pump(1000)
        GetType(Control).GetMethod("OnEnter", Flags).Invoke(Lv, New Object() {EventArgs.Empty})
        Click("PasteToolStripMenuItem_Click")
        Pump(800)
        Dim copied As String = Path.Combine(Dir, "sub", "a.jpg")
        Assert.True(File.Exists(copied))
        Assert.True(File.Exists(Path.Combine(Dir, "a.jpg")))
        ' The last undo entry must be the copy, which undo then removes.
        Assert.Equal(clsUndo.EnumActionType.Copy, Undo(Undo.Count - 1).ActionType)
        _main.UndoToolStripMenuItem_Click(_main, EventArgs.Empty)
        Pump(800)
        Assert.False(File.Exists(copied))
    End Sub

    <Fact>
    Public Sub SelectAll_CheckSelected_SelectChecked_Uncheck()
        LoadDir()
        Click("SelectAllToolStripMenuItem_Click")
        Assert.Equal(3, Lv.SelectedItems.Count)
        ' Checks the selected pictures: a.jpg and b.jpg must end up checked.
        Click("mnuCheckSelected_Click")
        Dim a As ListViewItem = Lv.Items(Path.Combine(Dir, "a.jpg"))
        Dim b As ListViewItem = Lv.Items(Path.Combine(Dir, "b.jpg"))
        Assert.True(a.Checked AndAlso b.Checked)
        Lv.SelectedItems.Clear()
        Pump(300)
        Click("mnuSelectChecked_Click")
        Assert.True(a.Selected AndAlso b.Selected)
        Click("mnuUncheck_Click")
        Assert.Equal(0, Lv.CheckedItems.Count)
    End Sub

    <Fact>
    Public Sub CheckSelected_MoreThanFive_LeavesTheSubfolderOutOfTheCheckedList()
        Main()
        Dim many As String = Path.Combine(Path.GetDirectoryName(Dir), "mainfolders6")
        If Directory.Exists(many) Then Directory.Delete(many, True)
        Directory.CreateDirectory(Path.Combine(many, "sub"))
        For Each n As String In {"a", "b", "c", "d", "e"}
            MakeJpeg(many, n & ".jpg", 40, 30)
        Next
        Load(many)
        Pump(500)
        Click("SelectAllToolStripMenuItem_Click")
        Assert.Equal(6, Lv.SelectedItems.Count)
        Click("mnuCheckSelected_Click")
        ' Of six selected items, five pictures are checked and the subfolder is not in the checked
        ' list.
        Assert.Equal(5, Lv.CheckedItems.Count)
        Assert.False(Lv.ColChecked.Contains(Path.Combine(many, "sub")))
        Click("mnuUncheck_Click")
    End Sub
End Class
