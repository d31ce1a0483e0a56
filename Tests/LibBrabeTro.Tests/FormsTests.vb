''' <summary>
''' The forms of LibBrabeTro with their resources: search and rename, language editor, logon.
''' </summary>
Public Class FormsTests
    ''' <summary>
    ''' Runs once before the first test: message boxes are suppressed, settings get a temp path if
    ''' none is set, and frmSRFiles is recorded as already shown once.
    ''' </summary>
    Shared Sub New()
        ClsGlobal.gNoMsgBox = True
        If String.IsNullOrEmpty(ClsGlobal.gPhotoPrinterSettingsPath) Then ClsGlobal.gPhotoPrinterSettingsPath = Path.Combine(TmpDir(), "BrabeTroSettings.XML")
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmSRFilesFirstShow", "False")
    End Sub

    Shared Function Friendly(Of T)(o As Object, name As String) As T
        ' Reads a non-public instance property by name, which gives the tests the form's controls.
        Return CType(o.GetType.GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(o), T)
    End Function

    <Fact> Public Sub SearchFiles_ShowsFolderWithRegexHelpAndIcons()
        Dim dir = TmpDir()
        Using f As New frmSRFiles(Nothing)
            f.Search(dir)
            Dim menu = Friendly(Of ContextMenuStrip)(f, "cmnuRegExSearch")
            ' 20 entries of RegexSyntax.xml, a separator and the credits taken from its comment.
            Assert.Equal(22, menu.Items.Count)
            Assert.Contains(".NET Regex", menu.Items(21).ToolTipText)
            Dim il = Friendly(Of ImageList)(f, "FolderImageList")
            ' Nine folder icons, with ClosedFolder at index 0.
            Assert.Equal(9, il.Images.Count)
            Assert.Equal(0, il.Images.IndexOfKey("ClosedFolder"))
            Assert.Equal(dir, Friendly(Of TextBox)(f, "txtFolder").Text)
        End Using
    End Sub

    <Fact> Public Sub LanguageEditor_ShowsTheDocumentAsTreeByDepth()
        Dim d As New XmlDocument
        d.LoadXml("<?xml version=""1.0""?><root><general><Change><Deutsch>Ändern</Deutsch></Change></general></root>")
        Dim depths As New List(Of String)
        Dim err = WhenShown(Of frmImportLang)(
            Sub(f)
                Dim tv = CType(f.Controls.Find("tvLang", True)(0), TreeView)
                ' From the second top node the walk follows first children down, so each entry
                ' pairs a level's text with its image index, 0 to 4.
                Dim n = tv.Nodes(1)
                While n IsNot Nothing
                    depths.Add(n.Text & n.ImageIndex)
                    n = If(n.Nodes.Count > 0, n.Nodes(0), Nothing)
                End While
                Assert.Equal(7, tv.ImageList.Images.Count)
            End Sub)
        Using f As New frmImportLang(Nothing)
            f.EditLang(d)
        End Using
        Assert.Null(err())
        Assert.Equal({"root0", "general1", "Change2", "Deutsch3", "Ändern4"}, depths)
    End Sub

    <Fact> Public Sub ShowHist_HighLevelDraggedToZeroThenLowLevelRight()
        Using f As New frmShowHist
            f.ShowHist(Plain(20, 20, Color.Gray))
            Dim w = f.ClientSize.Width, h = f.ClientSize.Height
            Dim mouse = Sub(name As String, x As Integer, y As Integer) GetType(frmShowHist).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {f, New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
            ' Both drags end far outside the client area (-2w and 2w); the form is expected to
            ' stay open.
            mouse("frmShowHist_MouseDown", w - 1, 1) : mouse("frmShowHist_MouseUp", -2 * w, 1)
            mouse("frmShowHist_MouseDown", 0, h - 1) : mouse("frmShowHist_MouseUp", 2 * w, h - 1)
            Assert.True(f.Visible)
        End Using
    End Sub

    <Fact> Public Sub Logon_EnablesOKOnlyWithNameAndPassword()
        Using f As New frmLogon, p As New frmProgress
            f.Show() : p.Show()
            Dim ok = CType(f.Controls.Find("OK", True)(0), Button)
            ' A user name alone leaves OK disabled; adding the password enables it.
            f.txtUserName.Text = "admin"
            Assert.False(ok.Enabled)
            f.txtPassword.Text = "secret"
            Assert.True(ok.Enabled)
        End Using
    End Sub
End Class
