Imports System.IO
Imports System.Reflection
Imports System.Drawing.Imaging

''' <summary>
''' The start path and frmMain's rules on the running main window under Xvfb. The window is started
''' once, as My.Application starts it; the start's dialogs are answered as a user who accepts would.
''' </summary>
Public Class FrmMainTests
    Implements IClassFixture(Of EndOfRun)
    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    Private Shared _main As Form
    Private Shared _app As Object
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetDirectoryName(GetType(FrmMainTests).Assembly.Location), "pics" & Guid.NewGuid().ToString("N"))

    Private Shared Function Mb(ByVal o As Object, ByVal name As String) As Object
        Dim t As Type = If(TypeOf o Is Type, CType(o, Type), o.GetType)
        Dim inst As Object = If(TypeOf o Is Type, Nothing, o)
        Dim p As PropertyInfo = t.GetProperty(name, Flags)
        If p IsNot Nothing Then Return p.GetValue(inst, Nothing)
        Return t.GetField(name, Flags).GetValue(inst)
    End Function

    Private Shared Function Run(ByVal o As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return o.GetType.GetMethod(name, Flags).Invoke(o, args)
    End Function

    Private Shared Sub Pump(ByVal ms As Integer)
        Dim t As Date = Now.AddMilliseconds(ms)
        Do While Now < t
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Clicks Yes in the licence dialog and closes any other modal window of the start.</summary>
    Private Shared Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
            If f Is _main OrElse Not f.Modal Then Continue For
            Dim yes As Button = FindButton(f, DialogResult.Yes)
            If yes IsNot Nothing Then yes.PerformClick() Else f.Close()
        Next
    End Sub

    Private Shared Function FindButton(ByVal c As Control, ByVal r As DialogResult) As Button
        For Each child As Control In c.Controls
            If TypeOf child Is Button AndAlso CType(child, Button).DialogResult = r Then Return CType(child, Button)
            Dim b As Button = FindButton(child, r)
            If b IsNot Nothing Then Return b
        Next
        Return Nothing
    End Function

    Private Shared Sub MakeJpeg(ByVal file As String, ByVal c As Color)
        Using b As New Bitmap(80, 60)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(c)
            End Using
            b.Save(file, ImageFormat.Jpeg)
        End Using
    End Sub

    ''' <summary>Starts the program's main window once, from a fresh settings file and catalogue.</summary>
    Private Shared Function Main() As Form
        If _main IsNot Nothing Then Return _main
        Dim appDir As String = Path.GetDirectoryName(GetType(BrabeTro.frmMain).Assembly.Location)
        File.Delete(Path.Combine(appDir, "BrabeTroSettings.XML"))
        File.Delete(Path.Combine(appDir, "Database", "PPSqlite.sqlite"))
        Directory.CreateDirectory(Dir)
        MakeJpeg(Path.Combine(Dir, "a.jpg"), Color.Blue)
        MakeJpeg(Path.Combine(Dir, "b.jpg"), Color.Green)

        Dim appType As Type = GetType(BrabeTro.frmMain).Assembly.GetType("BrabeTro.My.MyApplication")
        _app = Activator.CreateInstance(appType, True)
        appType.GetMethod("OnCreateMainForm", Flags).Invoke(_app, Nothing)
        _main = CType(Mb(_app, "MainForm"), Form)
        Dim answer As New Timer With {.Interval = 300}
        AddHandler answer.Tick, AddressOf AnswerDialogs
        answer.Start()
        _main.Show()
        _main.Activate()
        Dim t As Date = Now.AddSeconds(90)
        Do Until CType(_main, BrabeTro.frmMain).Initialized OrElse Now > t
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return _main
    End Function

    <Fact>
    Public Sub Start_MyApplicationCreatesFrmMain_AcceptsLicence_InitDataOpensCatalogue()
        Dim frm As BrabeTro.frmMain = CType(Main(), BrabeTro.frmMain)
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

''' <summary>After the last test: the program's shutdown flag and the end of its message loop, so the run unloads.</summary>
Public Class EndOfRun
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        ClsGlobal.gShutdown = True
        ' Disposed here, the windows' controls are not left to Mono's finalizers after the display is gone.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
            f.Dispose()
        Next
        Application.Exit()
        Threading.Thread.Sleep(2000)
    End Sub
End Class
