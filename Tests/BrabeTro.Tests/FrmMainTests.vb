Imports System.IO
Imports System.Drawing.Imaging

''' <summary>
''' The start path and frmMain's rules on the running main window under Xvfb. The window is started
''' once, as My.Application starts it; the start's dialogs are answered as a user who accepts would.
''' </summary>
Public Class FrmMainTests
    Implements IClassFixture(Of EndOfRun)
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetDirectoryName(GetType(FrmMainTests).Assembly.Location), "pics" & Guid.NewGuid().ToString("N"))

    Private Shared Sub MakeJpeg(ByVal file As String, ByVal c As Color)
        Using b As New Bitmap(80, 60)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(c)
            End Using
            b.Save(file, ImageFormat.Jpeg)
        End Using
    End Sub

    ''' <summary>What the window showed right after its start: title, the tree's selected folder, the list's item count and selected items.</summary>
    Private Shared Started As String

    ''' <summary>Starts the program's main window once, given one of a folder's two pictures as its command line; only its Yes buttons answer.</summary>
    Private Shared Function Main() As Form
        If _main IsNot Nothing Then Return _main
        Directory.CreateDirectory(Dir)
        MakeJpeg(Path.Combine(Dir, "a.jpg"), Color.Blue)
        MakeJpeg(Path.Combine(Dir, "b.jpg"), Color.Green)
        Buttons = {DialogResult.Yes}
        Dim app As Object = Mb(GetType(BrabeTro.frmMain).Assembly.GetType("BrabeTro.My.MyProject"), "Application")
        GetType(ApplicationServices.ConsoleApplicationBase).GetProperty("InternalCommandLine", Flags).SetValue(app, New ObjectModel.ReadOnlyCollection(Of String)({Path.Combine(Dir, "b.jpg")}), Nothing)
        StartMain()
        Dim lv As ListView = CType(Mb(_main, "Listview"), ListView)
        Started = String.Join("|", _main.Text, CType(Mb(_main, "clsTV"), TreeView).SelectedNode.Name, lv.Items.Count, String.Join(",", lv.SelectedItems.Cast(Of ListViewItem).Select(Function(i) i.Text)))
        Return _main
    End Function

    <Fact>
    Public Sub Start_MyApplicationCreatesFrmMain_AcceptsLicence_InitDataOpensCatalogue_StartsInThePicturesFolderWithThePictureSelected()
        Dim frm As BrabeTro.frmMain = CType(Main(), BrabeTro.frmMain)
        Assert.Equal(Dir & "|" & Dir & "|2|b.jpg", Started)
        Dim forms As Object = Mb(GetType(BrabeTro.frmMain).Assembly.GetType("BrabeTro.My.MyProject"), "Forms")
        Assert.Same(Mb(forms, "frmMain"), frm)
        Assert.True(frm.Initialized)
        Assert.Equal(AppVersion, GetSetting("PhotoPrinter", "Settings", "LicenseAcceptedVersion", "", ""))
        Assert.NotNull(frm.DBPP)
        Assert.True(File.Exists(CStr(Mb(frm, "WorkingDB"))))
        Assert.True(CType(Mb(frm, "clsTVData"), TreeView).Nodes.Count > 0)
    End Sub

    <Fact>
    Public Sub Folder_ShowsThumbnails_SelectionEnablesPictureMenus_RotateRecordsUndoAndRedo()
        Dim frm As BrabeTro.frmMain = CType(Main(), BrabeTro.frmMain)
        Dim lv As ListView = CType(Mb(frm, "Listview"), ListView)
        Run(frm, "LoadListView", Dir)
        Pump(1500)
        Assert.Equal(2, lv.Items.Count)

        Dim rotate As ToolStripMenuItem = CType(Mb(frm, "mnuRotateRight"), ToolStripMenuItem)
        lv.SelectedItems.Clear()
        Pump(800)
        Assert.False(rotate.Enabled)
        lv.Items(0).Selected = True
        Pump(800)
        Assert.True(rotate.Enabled)

        Undo.Clear()
        Redo.Clear()
        Run(frm, "mnuRotateRight_Click", frm, EventArgs.Empty)
        Assert.Equal(1, Undo.Count)
        Assert.Equal(clsUndo.EnumActionType.RotateRight, Undo(0).ActionType)
        frm.UndoToolStripMenuItem_Click(frm, EventArgs.Empty)
        Pump(300)
        Assert.Equal(0, Undo.Count)
        Assert.Equal(1, Redo.Count)
    End Sub

    <Fact>
    Public Sub Favourites_AddFavourite_StoresRowAndMenuItem()
        Dim frm As BrabeTro.frmMain = CType(Main(), BrabeTro.frmMain)
        Dim lv As ListView = CType(Mb(frm, "Listview"), ListView)
        ' LoadListView skips a load while thumbnails are still drawn: it is asked again until the list shows Dir.
        Dim t As Date = Now.AddSeconds(10)
        Do
            Run(frm, "LoadListView", Dir)
            Pump(500)
        Loop Until lv.Items.Count > 0 OrElse Now > t
        Dim plv As Object = lv
        plv.SelImagePath = lv.Items(0).Name
        Dim before As Integer = frm.DBPP.Favorites.Count
        Dim items As Integer = frm.mnuFavorites.DropDownItems.Count
        Run(frm, "mnuAddFav_Click", frm.mnuAddFav, EventArgs.Empty)
        Assert.Equal(before + 1, frm.DBPP.Favorites.Count)
        Assert.Equal(items + 1, frm.mnuFavorites.DropDownItems.Count)
    End Sub
End Class
