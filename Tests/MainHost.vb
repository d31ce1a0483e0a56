''' <summary>
''' The host of the main-window tests, linked into BrabeTro.Tests, MainData.Tests, MainFolders.Tests,
''' MainPictures.Tests and MainViewer.Tests (in each project's root namespace, beside its test class):
''' frmMain started once as My.Application starts it, its modal windows (the licence dialog first)
''' answered by a timer as a user who accepts would, the reflection helpers and the end-of-run fixture.
''' </summary>
Friend Module MainHost
    Friend Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static
    Friend _main As BrabeTro.frmMain
    Friend _app As Object
    ''' <summary>A test's answer to the next modal windows: True when it handled the window.</summary>
    Friend Answer As Func(Of Form, Boolean)
    ''' <summary>The modal windows seen, as type:title.</summary>
    Friend Shown As New List(Of String)
    ''' <summary>The buttons that answer a window that Answer leaves, in this order (None: a button titled Yes, Ja or OK); else it is closed.</summary>
    Friend Buttons As DialogResult() = {DialogResult.Yes, DialogResult.OK, DialogResult.None}

    Friend Function Mb(ByVal o As Object, ByVal name As String) As Object
        Dim t As Type = If(TypeOf o Is Type, CType(o, Type), o.GetType)
        Dim inst As Object = If(TypeOf o Is Type, Nothing, o)
        Dim p As Reflection.PropertyInfo = t.GetProperty(name, Flags)
        If p IsNot Nothing Then Return p.GetValue(inst, Nothing)
        Return t.GetField(name, Flags).GetValue(inst)
    End Function

    Friend Function Run(ByVal o As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return o.GetType.GetMethod(name, Flags).Invoke(o, args)
    End Function

    Friend Sub Click(ByVal o As Object, ByVal name As String)
        Run(o, name, o, EventArgs.Empty)
    End Sub

    Friend Sub Pump(ByVal ms As Integer)
        Dim t As Date = Now.AddMilliseconds(ms)
        Do While Now < t
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Friend Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
            If f Is _main OrElse Not f.Modal OrElse Not f.Visible Then Continue For
            Shown.Add(f.GetType.Name & ":" & f.Text)
            If Answer IsNot Nothing AndAlso Answer(f) Then Continue For
            Dim b As Button = Buttons.Select(Function(r) FindButton(f, r)).FirstOrDefault(Function(x) x IsNot Nothing)
            If b IsNot Nothing Then b.PerformClick() Else f.Close()
        Next
    End Sub

    Friend Function FindButton(ByVal c As Control, ByVal r As DialogResult) As Button
        For Each child As Control In c.Controls
            If TypeOf child Is Button AndAlso If(r = DialogResult.None, {"Yes", "Ja", "OK"}.Contains(child.Text.Replace("&", "")), CType(child, Button).DialogResult = r) Then Return CType(child, Button)
            Dim b As Button = FindButton(child, r)
            If b IsNot Nothing Then Return b
        Next
        Return Nothing
    End Function

    Friend Function SizeOf(ByVal f As String) As Size
        Using img As Image = Image.FromFile(f)
            Return img.Size
        End Using
    End Function

    ''' <summary>Writes a w x h JPEG (blue, with a red ellipse in its upper left quarter) as dir/name.</summary>
    Friend Function MakeJpeg(ByVal dir As String, ByVal name As String, ByVal w As Integer, ByVal h As Integer) As String
        Dim f As String = IO.Path.Combine(dir, name)
        Using b As New Bitmap(w, h)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(Color.SteelBlue)
                g.FillEllipse(Brushes.Red, 0, 0, w \ 2, h \ 2)
            End Using
            b.Save(f, Imaging.ImageFormat.Jpeg)
        End Using
        Return f
    End Function

    ''' <summary>Shows dir in the list with the named items selected, once the list holds an item for each of its files.</summary>
    Friend Function ShowFolder(ByVal dir As String, ParamArray selected() As String) As ListView
        Dim frm As BrabeTro.frmMain = Main()
        Dim lv As ListView = CType(Mb(frm, "Listview"), ListView)
        Dim t As Date = Now.AddSeconds(10)
        Do Until CStr(CType(lv, Object).path) = dir OrElse Now > t
            Run(frm, "LoadListView", dir)
            Pump(300)
        Loop
        Do Until lv.Items.Cast(Of ListViewItem).Count(Function(i) i.Name.StartsWith(dir)) >= IO.Directory.GetFiles(dir).Length OrElse Now > t
            Pump(100)
        Loop
        Pump(300)
        lv.SelectedItems.Clear()
        If selected.Length > 0 Then CType(lv, Object).SelImagePath = IO.Path.Combine(dir, selected(0))
        For Each it As ListViewItem In lv.Items
            it.Selected = selected.Any(Function(n) IO.Path.Combine(dir, n) = it.Name)
        Next
        Pump(300)
        Return lv
    End Function

    Friend Function Main() As BrabeTro.frmMain
        If _main Is Nothing Then StartMain()
        Return _main
    End Function

    ''' <summary>Starts the main window, from a fresh settings file and catalogue, answering its modal windows every answerEvery ms.</summary>
    Friend Sub StartMain(Optional ByVal answerEvery As Integer = 300)
        Dim appDir As String = IO.Path.GetDirectoryName(GetType(BrabeTro.frmMain).Assembly.Location)
        IO.File.Delete(IO.Path.Combine(appDir, "BrabeTroSettings.XML"))
        IO.File.Delete(IO.Path.Combine(appDir, "Database", "PPSqlite.sqlite"))
        Dim appType As Type = GetType(BrabeTro.frmMain).Assembly.GetType("BrabeTro.My.MyApplication")
        _app = Activator.CreateInstance(appType, True)
        appType.GetMethod("OnCreateMainForm", Flags).Invoke(_app, Nothing)
        _main = CType(Mb(_app, "MainForm"), BrabeTro.frmMain)
        Dim answerTimer As New Timer With {.Interval = answerEvery}
        AddHandler answerTimer.Tick, AddressOf AnswerDialogs
        answerTimer.Start()
        _main.Show()
        _main.Activate()
        Dim t As Date = Now.AddSeconds(90)
        Do Until _main.Initialized OrElse Now > t
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        ' The tree's deferred selection of the start folder is done before the first test picks its own.
        Pump(2000)
    End Sub
End Module

''' <summary>After the last test: the program's shutdown flag, so that folder-watcher events (the tree watches the
''' temp folder, where other programs write) no longer start work, and the end of its message loop, so the run unloads.</summary>
Public Class EndOfRun
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        ClsGlobal.gShutdown = True
        ' File-watcher threads still at work end on the log, not on a message box that no one answers, and their
        ' calls into the window are run before it goes.
        ClsGlobal.gNoMsgBox = True
        Pump(1000)
        ' Disposed here, the windows' controls are not left to Mono's finalizers after the display is gone.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
            f.Dispose()
        Next
        Application.Exit()
        Threading.Thread.Sleep(2000)
    End Sub
End Class
