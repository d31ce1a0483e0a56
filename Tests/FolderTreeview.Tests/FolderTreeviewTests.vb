' Tests the folder tree control on a real shown form, over a fresh folder set (a/b and c/d) under
' a per-instance GUID directory. xUnit builds a new instance for each fact, so the constructor's
' form, tree and folders exist once per test, and Dispose removes them. The nested Tree subclass
' answers the copy/move menu and raises drops itself, so drop handling can be checked without a
' mouse. Only the last test drives a real drag through xdotool.
Imports System.IO

Public Class FolderTreeviewTests
    Implements IDisposable

    ''' <summary>Picks an entry of the tree's copy/move menu as soon as it opens, and raises its drop.</summary>
    Private Class Tree
        Inherits clsFolderTreeview.ClsFolderTreeview
        ''' <summary>
        ''' Index of the cmnuCopyMove entry clicked when the menu opens; in the tests below, 1 gives
        ''' a move and 2 gives no effect and no event.
        ''' </summary>
        Public Choice As Integer
        Public Sub New()
            ' Registered in the constructor, before any drop, so the menu the drop handler opens
            ' is answered at once without user input.
            AddHandler cmnuCopyMove.Opened, Sub() cmnuCopyMove.Items(Choice).PerformClick()
        End Sub
        ''' <summary>
        ''' p must be in screen coordinates, as ScreenPoint gives them, since DragEventArgs carries
        ''' screen X and Y.
        ''' </summary>
        Public Function Drop(data As IDataObject, p As Point) As DragDropEffects
            ' Both Copy and Move are offered and Effect starts at None, so the returned value is
            ' whatever the tree's drop handler set.
            Dim e As New DragEventArgs(data, 0, p.X, p.Y, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None)
            OnDragDrop(e)
            Return e.Effect
        End Function
    End Class

    Private ReadOnly base As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ftv_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Placed at the screen origin so node bounds turned into screen points land on this form,
    ''' which the xdotool drag needs.
    ''' </summary>
    Private ReadOnly f As New Form With {.ClientSize = New Size(300, 400), .StartPosition = FormStartPosition.Manual, .Location = Point.Empty}
    Private ReadOnly tv As New Tree With {.Dock = DockStyle.Fill}

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(base, "a", "b"))
        Directory.CreateDirectory(Path.Combine(base, "c", "d"))
        f.Controls.Add(tv)
        f.Show()
        ' Loading with a/b makes that node the selection, which the first test checks; DoEvents
        ' lets the load's pending messages run.
        tv.LoadTree(Path.Combine(base, "a", "b"))
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Dispose()
        ' The recursive delete also removes what tests create or rename, such as e or x.txt-style
        ' files.
        Directory.Delete(base, True)
    End Sub

    ''' <summary>
    ''' Nodes carry their full path as Name and Find searches every level; Single throws unless
    ''' exactly one such node is loaded.
    ''' </summary>
    Private Function Node(rel As String) As TreeNode
        Return tv.Nodes.Find(Path.Combine(base, rel), True).Single()
    End Function

    ''' <summary>
    ''' Five pixels inside the node's bounds, turned into screen coordinates for drops and the
    ''' xdotool script.
    ''' </summary>
    Private Function ScreenPoint(n As TreeNode) As Point
        Return tv.PointToScreen(New Point(n.Bounds.X + 5, n.Bounds.Y + 5))
    End Function

    <Fact>
    Public Sub LoadTree_ShowsDrivesAndFoldersAndExpands()
        Assert.True(tv.tvComputer.Nodes.Count > 0)
        Assert.Same(Node(Path.Combine("a", "b")), tv.SelectedNode)
        Node("c").Expand()
        Assert.Equal(Path.Combine(base, "c", "d"), Node("c").Nodes.Cast(Of TreeNode).Single().Name)
    End Sub

    <Fact>
    Public Sub RenamingAFolder_RenamesItsLoadedSubfolders()
        ' After the expand, d still holds its Dummy placeholder.
        Node("c").Expand()
        ' The disk is changed first; UpdateTreeview then gets the new path and the old path, in
        ' that order.
        Directory.Move(Path.Combine(base, "c"), Path.Combine(base, "e"))
        tv.UpdateTreeview(Path.Combine(base, "e"), Path.Combine(base, "c"))
        Assert.Equal(Path.Combine(base, "e", "d"), CStr(Node("e").Nodes(0).Tag))
        Assert.Same(Node(Path.Combine("e", "d")), Node("e").Nodes(0))
    End Sub

    <Fact>
    Public Sub GetWordAt_ReturnsTheWordUnderThePointer()
        Dim n = Node("c")
        n.Text = "one two,three"
        ' at(i) is one pixel left of the end of the first i characters, so it falls on character
        ' i-1: at(2) on the n of one, at(6) on the w of two, at(12) on the e of three; the comma
        ' splits words like the space.
        Dim at = Function(i As Integer) New Point(n.Bounds.Left + TextRenderer.MeasureText(n.Text.Substring(0, i), n.NodeFont).Width - 1, n.Bounds.Top + 2)
        Assert.Equal("one", tv.GetWordAt(at(2)))
        Assert.Equal("two", tv.GetWordAt(at(6)))
        Assert.Equal("three", tv.GetWordAt(at(12)))
    End Sub

    <Fact>
    Public Sub SelectingAFolder_RaisesFolderSelectedAndAVetoKeepsTheOldOne()
        Dim folders As New List(Of String)
        AddHandler tv.FolderSelected, Sub(s, e)
                                          folders.Add(e.Folder)
                                          ' Only the second selection is vetoed, so c is kept and
                                          ' a is refused.
                                          e.Cancel = folders.Count > 1
                                      End Sub
        tv.SelectedNode = Node("c")
        tv.SelectedNode = Node("a")
        Assert.Equal({Path.Combine(base, "c"), Path.Combine(base, "a")}, folders)
        Assert.Same(Node("c"), tv.SelectedNode)
        Assert.Same(Node("c"), tv.SelNode)
    End Sub

    <Fact>
    Public Sub DroppingFiles_RaisesCopyOrMoveFilesWithTheChosenAction()
        Dim got As clsFolderTreeview.ClsFolderTreeview.CopyOrMoveFilesEventArgs = Nothing
        ' The handler takes its arguments ByRef and reports success, as a real copy would.
        AddHandler tv.CopyOrMoveFiles, Sub(s As Object, ByRef e As clsFolderTreeview.ClsFolderTreeview.CopyOrMoveFilesEventArgs)
                                           got = e
                                           e.CopySuccessful = True
                                       End Sub
        Dim files = {Path.Combine(base, "x.jpg")}
        tv.Choice = 1
        ' The file x.jpg need not exist: only the raised event and the returned effect are
        ' checked.
        Assert.Equal(DragDropEffects.Move, tv.Drop(New DataObject(DataFormats.FileDrop, files), ScreenPoint(Node("c"))))
        Assert.Equal(ClsGlobal.enumCopyMove.move, got.CopyOrMove)
        Assert.Equal(Path.Combine(base, "c"), got.Path)
        Assert.Equal(files, got.fdl)
        got = Nothing
        tv.Choice = 2
        Assert.Equal(DragDropEffects.None, tv.Drop(New DataObject(DataFormats.FileDrop, files), ScreenPoint(Node("c"))))
        Assert.Null(got)
    End Sub

    <Fact>
    Public Sub MovingAFolderOutByMouse_RaisesDeleteFilesForTheSource()
        Dim deleted As DeleteFilesEventArgs = Nothing
        ' Copy is reported successful so the move goes on to the DeleteFiles step for the source.
        AddHandler tv.CopyOrMoveFiles, Sub(s As Object, ByRef e As clsFolderTreeview.ClsFolderTreeview.CopyOrMoveFilesEventArgs) e.CopySuccessful = True
        AddHandler tv.DeleteFiles, Sub(s As Object, ByRef e As DeleteFilesEventArgs) deleted = e
        tv.Choice = 1
        ' Both nodes are scrolled into view and messages pumped before their bounds are read.
        Node("c").EnsureVisible()
        Node("a").EnsureVisible()
        Application.DoEvents()
        Dim pa As Point = ScreenPoint(Node("a")), pc As Point = ScreenPoint(Node("c"))
        ' A real drag under X: press on c, move away, release on a (tried again when X lost the drag).
        For attempt As Integer = 1 To 3
            If deleted IsNot Nothing Then Exit For
            f.Activate()
            Dim args As String = String.Format("mousemove {0} {1} sleep 0.3 mousedown 1 sleep 0.3", pc.X, pc.Y)
            ' Six steps of +2/-3 pixels (12 right, 18 up in all) move the pointer far enough from
            ' the press to start a drag.
            For i As Integer = 1 To 6
                args &= String.Format(" mousemove {0} {1} sleep 0.1", pc.X + 2 * i, pc.Y - 3 * i)
            Next
            ' The last 2/1-pixel nudge over a gives the target a drag-over move before the
            ' release.
            args &= String.Format(" mousemove {0} {1} sleep 0.5 mousemove {2} {3} sleep 0.5 mouseup 1", pa.X, pa.Y, pa.X + 2, pa.Y + 1)
            Dim p = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False})
            Dim t0 As Date = Now
            ' Messages are pumped while xdotool runs, since the drag and its events need this
            ' thread's message loop; each attempt waits at most 10 seconds.
            While deleted Is Nothing AndAlso (Now - t0).TotalSeconds < 10
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
            ' Waiting for the process keeps a retry's commands from overlapping the previous
            ' script.
            p.WaitForExit()
        Next
        Assert.NotNull(deleted)
        Assert.Equal({Path.Combine(base, "c")}, deleted.fdl)
    End Sub
End Class
