Imports System.IO
Imports System.Reflection
Imports System.Xml

''' <summary>
''' The settings jobs of the running main window: language switch, language import and edit,
''' search and rename of files. Dialogs that the class's timer would close unanswered are
''' answered from their Load, before the timer can reach them.
''' </summary>
Partial Public Class FrmMainTests

    ''' <summary>Runs the answer once, from the message loop the dialog has just entered.</summary>
    Private Shared Sub AnswerOnLoad(ByVal f As Form, ByVal answer As Action)
        Dim h As EventHandler = Nothing
        h = Sub(s, e)
                RemoveHandler f.Load, h
                f.BeginInvoke(answer)
            End Sub
        AddHandler f.Load, h
    End Sub

    Private Shared Function Menu(ByVal frm As Form, ByVal name As String) As ToolStripMenuItem
        Return CType(Mb(frm, name), ToolStripMenuItem)
    End Function

    ''' <summary>Titles of the translation prompts (form.key) seen while a language test runs; each is taken with its default.</summary>
    Private Shared ReadOnly Prompts As New List(Of String)

    Private Shared Sub AnswerPrompts(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
            If f.GetType IsNot GetType(Form) OrElse Not f.Visible OrElse Not f.Controls.OfType(Of TextBox).Any Then Continue For
            Prompts.Add(f.Text)
            f.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
        Next
    End Sub

    ''' <summary>A switch back to German leaves the session as it started: nothing left to translate.</summary>
    Private Shared Sub BackToGerman(ByVal frm As BrabeTro.frmMain)
        If Language <> "Deutsch" Then Run(frm, "LanguageToolStripMenuItem_Click", Menu(frm, "mnuLangDeutsch"), EventArgs.Empty)
        GetType(ClsGlobal).GetField("_lastLanguage", Flags).SetValue(Nothing, "Deutsch")
    End Sub

    <Fact>
    Public Sub Language_EnglishThenDeutsch_ChangesTheMenusAndStoresTheChoice()
        Dim frm As BrabeTro.frmMain = CType(Main(), BrabeTro.frmMain)
        Dim lang As ToolStripMenuItem = Menu(frm, "mnuLanguage")
        Dim answer As New Timer With {.Interval = 50}
        AddHandler answer.Tick, AddressOf AnswerPrompts
        answer.Start()
        Try
            Run(frm, "LanguageToolStripMenuItem_Click", Menu(frm, "mnuLangEnglish"), EventArgs.Empty)
            Assert.Equal("&Language", lang.Text)
            Assert.Equal("&Donate", Menu(frm, "mnuDonate").Text)
            Assert.True(Menu(frm, "mnuLangEnglish").Checked)
            Assert.False(Menu(frm, "mnuLangDeutsch").Checked)
            Assert.Equal("English", GetSetting("PhotoPrinter", "Settings", "Language", "", ""))
            ' In English the list's status and every window that translates itself (built as the program builds it, translated
            ' as the switch translates an open window) take their texts from the file, asking for none.
            ShowFolder(Dir, "a.jpg").Items(Path.Combine(Dir, "b.jpg")).Selected = True
            Assert.Equal("Altogether 2 pictures selected", CType(Mb(frm, "TSSLbl"), ToolStripStatusLabel).Text)
            Dim parts As Type() = {GetType(BrabeTro.frmMain), GetType(IFrmLang), GetType(clsPPData.frmBulkUpdate), GetType(clsZoomPictureBox.frmEdit), GetType(prjFTP.frmLogonFTP)}
            For Each t As Type In parts.SelectMany(Function(p) p.Assembly.GetTypes).Where(Function(x) GetType(Form).IsAssignableFrom(x) AndAlso GetType(IFrmLang).IsAssignableFrom(x) AndAlso x IsNot GetType(BrabeTro.frmMain))
                Using f As Form = CType(If(t.GetConstructor(Type.EmptyTypes) Is Nothing, Activator.CreateInstance(t, _app), Activator.CreateInstance(t)), Form)
                    CType(f, IFrmLang).Initlang()
                End Using
            Next
            ' A question asked twice by one dialog: its message from the first time is no text to translate.
            Using d As New dlgYesNoAlways
                d.Alert("Delete a.jpg?") : d.Alert("Delete b.jpg?")
            End Using
            ' The FTP/WebDAV logon, opened as the tree opens it (closed unanswered), shows its English texts.
            MainHost.Answer = Function(f)
                                  f.Close()
                                  Return True
                              End Function
            Using l As New prjFTP.frmLogonFTP
                l.Login(New LibBrabeTro.clsFTPWebDav.FTPProps)
                MainHost.Answer = Nothing
                Assert.Equal("&Password", CType(Mb(l, "PasswordLabel"), Label).Text)
            End Using
            Run(frm, "LanguageToolStripMenuItem_Click", Menu(frm, "mnuLangDeutsch"), EventArgs.Empty)
            Assert.Equal("&Sprache", lang.Text)
            Assert.Equal("Deutsch", GetSetting("PhotoPrinter", "Settings", "Language", "", ""))
        Finally
            BackToGerman(frm)
            answer.Dispose()
        End Try
        Assert.Equal("", String.Join(", ", Prompts))
    End Sub

    <Fact>
    Public Sub Language_ImportThenEditAndSave_TheEditedTextIsStoredAndUsed()
        Dim frm As BrabeTro.frmMain = CType(Main(), BrabeTro.frmMain)
        Dim file As String = Path.Combine(Dir, "lang.xml")
        ' The editor saves the whole language file, translations answered in the session too: put back afterwards,
        ' they would spare a later run's language test its prompts.
        Dim shipped As Byte() = System.IO.File.ReadAllBytes(LangSettingsPath)
        ' An earlier run's entry, saved into the program's language file, would be asked about before it is overwritten.
        Dim earlier As XmlNode = LangSettings.SelectSingleNode("/root/frmMain/NoCamFound")
        If earlier IsNot Nothing Then earlier.ParentNode.RemoveChild(earlier)
        System.IO.File.WriteAllText(file, "<?xml version=""1.0""?><root><frmMain><NoCamFound><Deutsch>Keine Kamera gefunden!</Deutsch><English>No camera</English></NoCamFound></frmMain></root>")
        ' A new editor, as frmMain makes its first one: the import below shows it for the first time.
        Dim editor As New frmImportLang(CType(_app, ApplicationServices.WindowsFormsApplicationBase))
        GetType(BrabeTro.frmMain).GetField("_frmImportLang", Flags).SetValue(frm, editor)
        Dim open As Object = Mb(editor, "cdlg1")
        Dim fileDialog As Form = CType(GetType(CommonDialog).GetField("form", Flags).GetValue(open), Form)
        AnswerOnLoad(fileDialog, Sub()
                                     CType(GetType(FileDialog).GetField("fileNameComboBox", Flags).GetValue(open), ComboBox).Text = file
                                     CType(GetType(FileDialog).GetField("openSaveButton", Flags).GetValue(open), Button).PerformClick()
                                 End Sub)
        ' Import is clicked as the user does: a greyed-out item merges nothing.
        AnswerOnLoad(editor, Sub()
                                 Menu(editor, "mnuImport").PerformClick()
                                 Run(editor, "mnuFileSave_Click", editor, EventArgs.Empty)
                                 Run(editor, "mnuExit_Click", editor, EventArgs.Empty)
                             End Sub)
        Run(frm, "mnuImportLang_Click", frm, EventArgs.Empty)
        Assert.Equal("No camera", LangSettings.SelectSingleNode("/root/frmMain/NoCamFound/English").InnerText)

        Dim importWhileEditing As Boolean = True
        AnswerOnLoad(editor, Sub()
                                 importWhileEditing = Menu(editor, "mnuImport").Enabled
                                 Dim tv As TreeView = CType(Mb(editor, "tvLang"), TreeView)
                                 Dim node As TreeNode = tv.Nodes.Find("#text", True).First(Function(n) CType(n.Tag, XmlNode).Value = "No camera")
                                 Run(editor, "tvLang_AfterLabelEdit", tv, New NodeLabelEditEventArgs(node, "No camera found"))
                                 Run(editor, "mnuFileSave_Click", editor, EventArgs.Empty)
                                 Run(editor, "mnuExit_Click", editor, EventArgs.Empty)
                             End Sub)
        Run(frm, "mnuEditLang_Click", frm, EventArgs.Empty)
        Assert.False(importWhileEditing)
        Dim saved As New XmlDocument
        saved.Load(LangSettingsPath)
        Assert.Equal("No camera found", saved.SelectSingleNode("/root/frmMain/NoCamFound/English").InnerText)
        Dim answer As New Timer With {.Interval = 50}
        AddHandler answer.Tick, AddressOf AnswerPrompts
        answer.Start()
        Try
            Run(frm, "LanguageToolStripMenuItem_Click", Menu(frm, "mnuLangEnglish"), EventArgs.Empty)
            Assert.Equal("No camera found", GetLang("NoCamFound", "Keine Kamera gefunden!", frm))
        Finally
            BackToGerman(frm)
            answer.Dispose()
            System.IO.File.WriteAllBytes(LangSettingsPath, shipped)
        End Try
    End Sub

    <Fact>
    Public Sub SearchReplace_RenamesTheMatchingFilesOfTheShownFolder()
        Dim frm As BrabeTro.frmMain = CType(Main(), BrabeTro.frmMain)
        Dim folder As String = Path.Combine(Dir, "rename")
        Directory.CreateDirectory(folder)
        For Each name As String In {"IMG_0001.txt", "IMG_0002.txt", "notes.txt"}
            System.IO.File.WriteAllText(Path.Combine(folder, name), name)
        Next
        Run(frm, "LoadListView", folder)
        Pump(800)
        Run(frm, "mnuSearchReplace_Click", frm, EventArgs.Empty)
        Dim sr As frmSRFiles = CType(Mb(frm, "_frmSR"), frmSRFiles)
        sr.txtSearch.Text = "IMG_"
        sr.btnSearch.PerformClick()
        sr.txtreplace.Text = "Urlaub_"
        sr.btnSRAll.PerformClick()
        sr.Hide()
        Assert.Equal({"Urlaub_0001.txt", "Urlaub_0002.txt", "notes.txt"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray)
        ' Recursive, files and folders: the folder comes first in the list, and the file inside it is renamed after it.
        Directory.CreateDirectory(Path.Combine(folder, "IMG_trip"))
        System.IO.File.WriteAllText(Path.Combine(folder, "IMG_trip", "IMG_0003.txt"), "3")
        sr.Show()
        CType(Mb(sr, "chkRekursive"), CheckBox).Checked = True
        CType(Mb(sr, "mnuSearchFilesAndFolders"), ToolStripMenuItem).PerformClick()
        sr.txtSearch.Text = ""
        sr.txtSearch.Text = "IMG_"
        sr.btnSearch.PerformClick()
        sr.btnSRAll.PerformClick()
        sr.Hide()
        Assert.True(System.IO.File.Exists(Path.Combine(folder, "Urlaub_trip", "Urlaub_0003.txt")))
        ' Deleting the matches stops at a folder with a file in it, after the first was deleted: the results are dropped, so no replace goes by the shifted list.
        Directory.CreateDirectory(Path.Combine(folder, "Leer_a"))
        Directory.CreateDirectory(Path.Combine(folder, "Leer_b"))
        sr.Show()
        CType(Mb(sr, "mnuSearchFoldersOnly"), ToolStripMenuItem).PerformClick()
        sr.txtSearch.Text = "Leer_"
        sr.btnSearch.PerformClick()
        Dim found As ListView = CType(Mb(sr, "lvSearch"), ListView)
        System.IO.File.WriteAllText(Path.Combine(found.Items(1).Name, "x.txt"), "x")
        For Each item As ListViewItem In found.Items
            item.Selected = True
        Next
        Answer = Function(f As Form)
                     Dim yes As Button = FindButton(f, DialogResult.None)
                     If yes IsNot Nothing Then yes.PerformClick()
                     Return yes IsNot Nothing
                 End Function
        Run(sr, "mnuDelete_Click", sr, EventArgs.Empty)
        Answer = Nothing
        sr.Hide()
        Assert.Equal(1, found.Items.Count)
        Assert.False(sr.btnSRAll.Enabled)
    End Sub
End Class
