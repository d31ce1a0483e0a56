''' <summary>
''' A temporary catalogue copied from the shipped empty one, opened as frmMain.InitData does:
''' a dsPP with its data tree and data list view on a shown form, and the tree loaded.
''' </summary>
Public Class Catalogue
    Implements IDisposable

    Public ReadOnly Dir As String
    Public ReadOnly File As String
    Public ReadOnly Tree As New clsPPDataTreeview
    Public ReadOnly List As New clsPictureDataListview
    Public ReadOnly Host As New Form With {.Width = 800, .Height = 600}
    Public DB As dsPP

    Public Sub New()
        ' As frmMain sets them: no message boxes in a test, and a status bar to report to.
        gNoMsgBox = True
        If gApplication Is Nothing Then gApplication = New ApplicationServices.WindowsFormsApplicationBase
        gStatusProgressbar = New NonErrorToolStripProgressBar(New ToolStripProgressBar)
        Dir = Path.Combine(Path.GetTempPath(), "ppdata_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        File = Path.Combine(Dir, "PPSqlite.sqlite")
        IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "PPSqliteEmpty.sqlite"), File)
        DB = New dsPP(File, Tree, List)
        DB.FilldsPPT()
        List.ThumbSize = 256
        List.tvData = Tree
        Tree.DBPP = DB
        Tree.Dock = DockStyle.Left
        List.Dock = DockStyle.Fill
        Host.Controls.Add(List)
        Host.Controls.Add(Tree)
        Host.Show()
        Tree.LoadData(List, 0, "", "", False, False, False, False, False)
    End Sub

    ''' <summary>The root's parent-category row (the self-link of category 0).</summary>
    Public ReadOnly Property RootPCat As dsPP.ParentCategoriesRow
        Get
            Return CType(Tree.Nodes(0).Tag, clsPPDataTreeview.DataNodeProps).ParentCategoryRow
        End Get
    End Property

    ''' <summary>Runs a scalar query on the file through a separate connection.</summary>
    Public Function Scalar(sql As String) As Object
        Using con As New SQLiteConnection("Data Source=" & File & ";Version=3;")
            con.Open()
            Using cmd As New SQLiteCommand(sql, con)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Calls a non-public method of the program, picked by name and number of arguments.</summary>
    Public Shared Function Invoke(target As Object, name As String, ParamArray args() As Object) As Object
        Dim m = target.GetType().GetMethods(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).
            First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length AndAlso
                       (args.Length = 0 OrElse args(0) Is Nothing OrElse x.GetParameters()(0).ParameterType.IsInstanceOfType(args(0))))
        Try
            Return m.Invoke(target, args)
        Catch ex As Reflection.TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Inserts a disk folder under a category as the tree does on a drop, with no dialog.</summary>
    Public Sub InsertFolder(folder As String, parent As dsPP.ParentCategoriesRow, Optional comment As String = "", Optional description As String = "")
        Invoke(Tree, "InsertFolder", folder, parent, True, False, True, False, comment, description, True, Nothing)
    End Sub

    ''' <summary>The (first) parent-category row of the category with this name.</summary>
    Public Function PCat(name As String) As dsPP.ParentCategoriesRow
        Dim id = CLng(Scalar("SELECT ID FROM Categories WHERE Name = '" & name & "'"))
        Dim cat = DB.Categories.FindByID(id)
        If cat Is Nothing Then
            DB.FilldsPPT(0, Nothing, Nothing, False, False, True, False, False)
            cat = DB.Categories.FindByID(id)
        End If
        Return cat.GetParentCategoriesRowsByParentCatCat_Cat()(0)
    End Function

    ''' <summary>Writes a small JPEG.</summary>
    Public Shared Sub MakePicture(file As String)
        Using bmp As New Bitmap(64, 48)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.SteelBlue)
            End Using
            bmp.Save(file, Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

    ''' <summary>
    ''' Answers the next modal dialog whose type name is typeName (e.g. "MessageBoxForm") with result,
    ''' after setup has filled it in, as a user would.
    ''' </summary>
    Public Shared Sub Answer(typeName As String, result As DialogResult, Optional setup As Action(Of Form) = Nothing)
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                    If f.GetType().Name = typeName AndAlso f.Visible AndAlso f.Modal Then
                                        tm.Stop()
                                        tm.Dispose()
                                        If setup IsNot Nothing Then setup(f)
                                        f.DialogResult = result
                                        Exit For
                                    End If
                                Next
                            End Sub
        tm.Start()
    End Sub

    ''' <summary>A folder Trip with two pictures and a sub-folder Beach with one.</summary>
    Public Function MakeTrip() As String
        Dim trip = Path.Combine(Dir, "Trip")
        Directory.CreateDirectory(Path.Combine(trip, "Beach"))
        MakePicture(Path.Combine(trip, "a.jpg"))
        MakePicture(Path.Combine(trip, "b.jpg"))
        MakePicture(Path.Combine(trip, "Beach", "c.jpg"))
        Return trip
    End Function

    ''' <summary>A control of a form, by its name.</summary>
    Public Shared Function Ctl(f As Form, name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
        If DB IsNot Nothing Then DB.ConPP.Close()
        SQLiteConnection.ClearAllPools()
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class
