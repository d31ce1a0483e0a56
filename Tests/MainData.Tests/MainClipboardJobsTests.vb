''' <summary>
''' Cut, copy and paste of categories and pictures through the clipboard, from the menus of the running
''' window's category tree and picture list, checked in the catalogue.
''' </summary>
Partial Public Class MainDataTests

    Private Shared Sub TreeMenu(ByVal handler As String, ByVal node As TreeNode)
        Tree.SelectedNode = node
        Pump(300)
        Invoke(Tree, handler, Tree, EventArgs.Empty)
        Pump(300)
    End Sub

    Private Shared Function CatID(ByVal node As TreeNode) As Long
        Return CType(node.Tag, clsPPData.clsPPDataTreeview.DataNodeProps).CategoryRow.ID
    End Function

    ''' <summary>Links of categories so named under the parent category, and the pictures in them.</summary>
    Private Shared Function Under(ByVal parent As Long, ByVal name As String) As Integer()
        Return {Count("SELECT COUNT(*) FROM ParentCategories p JOIN Categories c ON c.ID = p.CategoryID WHERE c.Name = '" & name & "' AND p.ParentCategoryID = " & parent),
                Count("SELECT COUNT(*) FROM CategoriesOfPictures o JOIN ParentCategories p ON p.CategoryID = o.CategoryID JOIN Categories c ON c.ID = p.CategoryID WHERE c.Name = '" & name & "' AND p.ParentCategoryID = " & parent)}
    End Function

    <Fact>
    Public Sub Categories_CopyAndCutPaste_FromTheTreesMenu()
        Dim frm = Main()
        Dim src As TreeNode = AddCategory("ClipCat")
        DropPictures(src)
        Dim dest As TreeNode = AddCategory("ClipTarget")
        TreeMenu("cmnuCopyClip_Click", src)
        TreeMenu("cmnuPaste_Click", dest)
        Assert.Equal({1, 2}, Under(CatID(dest), "ClipCat"))
        Assert.Equal({1, 2}, Under(0, "ClipCat"))
        ' Cut and paste moves the category with its pictures.
        TreeMenu("cmnuCut_Click", src)
        TreeMenu("cmnuPaste_Click", dest)
        Assert.Equal({2, 4}, Under(CatID(dest), "ClipCat"))
        Assert.Equal({0, 0}, Under(0, "ClipCat"))
        Assert.Equal({"ClipCat", "ClipCat"}, dest.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
        TreeMenu("cMnuDelete_Click", dest)
        Run("LoadListView", Pics)
    End Sub

    <Fact>
    Public Sub Pictures_CopyAndCutPaste_BetweenCategories()
        Dim frm = Main()
        Dim src As TreeNode = AddCategory("ClipPics")
        DropPictures(src)
        Dim dest As TreeNode = AddCategory("ClipPicsTarget")
        Dim pick = Sub(name As String)
                       Tree.SelectedNode = src
                       Pump(500)
                       For Each it As ListViewItem In Shown()
                           it.Selected = Path.GetFileName(it.Name) = name
                       Next
                   End Sub
        ' Copied in the list, pasted on the category from the tree's menu.
        pick("a.jpg")
        Invoke(LV, "CMnuCopy_Click", Mb(LV, "CMnuCopy"), EventArgs.Empty)
        TreeMenu("cmnuPaste_Click", dest)
        Assert.Equal({1, 1}, Under(0, "ClipPicsTarget"))
        Assert.Equal({1, 2}, Under(0, "ClipPics"))
        ' Cut in the list, pasted in the list that shows the other category: the picture moves.
        pick("b.jpg")
        Invoke(LV, "CMnuCopy_Click", Mb(LV, "CMnuCut"), EventArgs.Empty)
        Tree.SelectedNode = dest
        Pump(500)
        Invoke(LV, "CMnuPaste_Click", Mb(LV, "CMnuPaste"), EventArgs.Empty)
        Assert.Equal({1, 2}, Under(0, "ClipPicsTarget"))
        Assert.Equal({1, 1}, Under(0, "ClipPics"))
        Assert.Equal({"a.jpg", "b.jpg"}, Shown.Select(Function(i) Path.GetFileName(i.Name)).OrderBy(Function(s) s).ToArray)
        TreeMenu("cMnuDelete_Click", src)
        TreeMenu("cMnuDelete_Click", dest)
        Run("LoadListView", Pics)
    End Sub

    ''' <summary>Plain text that another program (xclip) offers after a copy in the program: Mono cannot read it (xclip
    ''' answers every format with its text), the window runs on and Paste turns off, also when the menus are set again; a
    ''' file list that another program offers in the clipboard's file list format turns it on again.</summary>
    <Fact>
    Public Sub TextAndFileListCopiedInAnotherProgram_TurnPasteOffAndOn()
        Dim frm = Main()
        Run("LoadListView", Pics)
        Pump(800)
        For Each it As ListViewItem In LV.Items
            it.Selected = Path.GetFileName(it.Name) = "a.jpg"
        Next
        GetType(Control).GetMethod("OnEnter", Flags).Invoke(LV, {EventArgs.Empty})
        Click("CopyToolStripMenuItem_Click")
        Pump(1500)
        Dim paste As ToolStripMenuItem = CType(Mb(frm, "PasteToolStripMenuItem"), ToolStripMenuItem)
        Dim xclip = Sub(args As String, data As Byte())
                        Dim p As Process = Process.Start(New ProcessStartInfo("xclip", "-selection clipboard" & args) With {.UseShellExecute = False, .RedirectStandardInput = True})
                        p.StandardInput.BaseStream.Write(data, 0, data.Length)
                        p.StandardInput.Close()
                        Pump(3000)
                    End Sub
        xclip("", Text.Encoding.UTF8.GetBytes("hello" & vbLf))
        Run("enableMenus")
        Assert.True(frm.Visible)
        Assert.False(paste.Enabled)
        Dim files As New MemoryStream
        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        bf.Serialize(files, New Specialized.StringCollection From {Path.Combine(Pics, "b.jpg")})
        xclip(" -t FileDrop", files.ToArray)
        Assert.True(paste.Enabled)
    End Sub
End Class
