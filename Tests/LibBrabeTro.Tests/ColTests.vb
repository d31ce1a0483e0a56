' Each fact builds its input inline and asserts exact results, so the expected values record the
' helpers' formats: key casing and renames in the keyed collections, depth-based image indexes in
' the XML tree, SQL literal escaping, and the two listing layouts.
Imports LibBrabeTro.clsCol
Imports LibBrabeTro.clsFTPWebDav

''' <summary>
''' The collections, the XML and SQL helpers, the listing parser and the drag scrolling.
''' </summary>
Public Class ColTests
    <Fact> Public Sub KeyedCollections_FollowRenamesAndReplaceByKey()
        Dim col As New clsColLVItems
        Dim a As New ListViewItem("b.jpg") With {.Name = "C:\B.jpg"}
        col.Add(a)
        col.Add(New ListViewItem("a.jpg") With {.Name = "C:\a.jpg"})
        ' Lookup by key ignores case: "c:\b.JPG" finds the item added as "C:\B.jpg".
        Assert.Same(a, col("c:\b.JPG"))
        ' Renaming the item moves its key: the old name is gone and the new one finds it.
        a.Name = "C:\c.jpg"
        Assert.False(col.Contains("C:\B.jpg"))
        Assert.Same(a, col("C:\c.jpg"))
        ' An item with a key already present replaces the old one, so the count stays 2.
        col.Add(New ListViewItem("c2") With {.Name = "C:\c.jpg"})
        Assert.Equal(2, col.Count)
        col.Sort(SortOrder.Ascending)
        Assert.Equal({"a.jpg", "c2"}, col.Select(Function(i) i.Text))
        col.Sort(SortOrder.Descending)
        Assert.Equal("c2", col(0).Text)

        Dim chk As New clsColCheckedItems
        chk.Add(New CheckedItem(a))
        ' Changing FileName rekeys the checked item, so Contains and Remove then use the new path.
        chk("C:\c.jpg").FileName = "D:\c.jpg"
        Assert.True(chk.Contains("D:\c.jpg"))
        Assert.True(chk.Remove("D:\c.jpg"))
        Assert.Equal(0, chk.Count)

        Dim hist As New clsColFolder
        hist.Add("C:\A", Nothing)
        ' An FTP entry has no local Path (Nothing) and keeps its FTPProps; Insert(1) puts C:\D
        ' between the two.
        hist.Add(New FTPProps With {.Folder = "pics"}, "x.jpg")
        hist.Insert(1, "C:\D", Nothing)
        Assert.Equal({"C:\A", "C:\D", Nothing}, hist.Select(Function(f) f.Path))
        Assert.Equal("pics", hist(2).ftpProps.Folder)
    End Sub

    <Fact> Public Sub Xml_KeysTreeAndRename()
        ' Spaces and punctuation are dropped, umlauts kept, and a leading digit gets an
        ' underscore; input that is only such characters gives "".
        Assert.Equal("_3ÄpfelundBirnen", clsXML.CreateXMLKey("3 Äpfel und Birnen!"))
        Assert.Equal("", clsXML.CreateXMLKey(" !? "))
        Dim d As New XmlDocument
        d.LoadXml("<root><frmMain><btnOK><Deutsch>OK</Deutsch></btnOK></frmMain></root>")
        Dim tn As New TreeNode("root")
        clsXML.ReadXMLChildren(d.DocumentElement, tn, 0)
        Dim lang = tn.Nodes(0).Nodes(0).Nodes(0)
        ' Image index equals depth: the language element at 3 and its text at 4.
        Assert.Equal({"Deutsch", "3", "OK", "4"}, {lang.Text, CStr(lang.ImageIndex), lang.Nodes(0).Text, CStr(lang.Nodes(0).ImageIndex)})
        ' The renamed element replaces the old one in the document and becomes the tree node's
        ' Tag.
        Dim n = clsXML.RenameXMLNode(CType(lang.Tag, XmlNode), "English", lang)
        Assert.Same(n, lang.Tag)
        Assert.Equal("<root><frmMain><btnOK><English>OK</English></btnOK></frmMain></root>", d.OuterXml)
    End Sub

    <Fact> Public Sub Tools_MakeSqlLiterals()
        Assert.Equal("'O''Neil'", clsTools.MakeFitForQueryP("O'Neil", True))
        Assert.Equal("O''Neil", clsTools.MakeFitForQuery("O'Neil", True))
        Assert.Equal("'%O''Neil%'", clsTools.MakeFitForQueryWCP("O'Neil"))
        ' The P forms add quotes and double single quotes; SelectP also brackets * and % for
        ' DataTable LIKE.
        Assert.Equal("'C:\[*]a[%]''b'", clsTools.MakeFitForQuerySelectP("C:\*a%'b"))
        Dim t As New DataTable
        t.Columns.Add("Folder")
        t.Rows.Add("C:\*a%'b") : t.Rows.Add("C:\xa%'b")
        ' The escaped pattern matches only the literal row, not the one differing at the bracketed
        ' *.
        Assert.Single(t.Select("Folder LIKE " & clsTools.MakeFitForQuerySelectP("C:\*a%'b")))
    End Sub

    <Fact> Public Sub ExtFileInfo_ParsesFtpAndWebDavLines()
        ' Name is everything after the time, spaces included; a date without a year takes the
        ' current year.
        Dim f As New ExtFileInfo("-rw-r--r-- 1 user group 2048 Mar 5 12:30 a b.jpg")
        Assert.Equal({"-rw-r--r--", "user", "a b.jpg"}, {f.Permission, f.Owner, f.Name})
        Assert.Equal(ExtFileInfo.ExtFileType.File, f.FileType)
        Assert.Equal(2048, f.Size)
        Assert.Equal(New Date(Now.Year, 3, 5, 12, 30, 0), f.Date)
        Assert.Equal(ExtFileInfo.ExtFileType.Directory, New ExtFileInfo("drwxr-xr-x 2 user group 4096 Mar 5 12:30 sub").FileType)
        ' WebDAV form: path, ChrW(8), then property XML; a collection is a Directory and the name
        ' loses its outer slashes.
        Dim d As New ExtFileInfo("/dav/pics/" & ChrW(8) & "<d:resourcetype xmlns:d=""DAV:""><d:collection/></d:resourcetype>" &
                                 "<d:getlastmodified xmlns:d=""DAV:"">Tue, 05 Mar 2024 12:30:00 GMT</d:getlastmodified>")
        Assert.Equal(ExtFileInfo.ExtFileType.Directory, d.FileType)
        Assert.Equal("dav/pics", d.Name)
        Dim g As New ExtFileInfo("a.jpg" & ChrW(8) & "<d:resourcetype xmlns:d=""DAV:""/><d:getcontentlength xmlns:d=""DAV:"">77</d:getcontentlength>")
        Assert.Equal(77, g.Size)
    End Sub

    <Fact> Public Sub SendMessage_ScrollsATreeByOneLine()
        Using f As New Form With {.Height = 200}, tv As New TreeView With {.Dock = DockStyle.Fill}
            For i = 1 To 50 : tv.Nodes.Add("n" & i) : Next
            f.Controls.Add(tv) : f.Show()
            ' The tree needs a handle, hence the shown form; one SB_LINEDOWN moves TopNode from n1
            ' to n2.
            clsApi.SendMessage(tv.Handle, clsApi.WM_VSCROLL, clsApi.SB_LINEDOWN, 1)
            Assert.Equal("n2", tv.TopNode.Text)
            clsApi.SendMessage(tv.Handle, clsApi.WM_VSCROLL, clsApi.SB_LINEUP, 1)
            Assert.Equal("n1", tv.TopNode.Text)
        End Using
    End Sub
End Class
