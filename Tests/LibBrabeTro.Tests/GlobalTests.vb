' Exercises the shared state of ClsGlobal: settings kept in an XML file, the language document
' used for translation, the yes/no/always answer for overwriting translations, the undo and redo
' lists with their backup files, and helpers that number free file names. The shared constructor
' runs before any test and turns message boxes off, so a failing call returns instead of waiting
' for a click. Tests that switch to English restore both Language and the private _lastLanguage in
' a Finally, so German holds again for the other tests. Tests share these statics, so each one
' first sets the state it reads.
Imports LibBrabeTro.clsCol

''' <summary>
''' ClsGlobal: settings, translation, undo/redo and file helpers.
''' </summary>
Public Class GlobalTests
    Shared Sub New()
        ClsGlobal.gNoMsgBox = True
        ' Each run writes its settings into a new random folder, so keys saved by an earlier run
        ' never show up in EnumSetting's list.
        ClsGlobal.gPhotoPrinterSettingsPath = Path.Combine(TmpDir(), "BrabeTroSettings.XML")
    End Sub

    <Fact> Public Sub Settings_AreSavedReadAndListed()
        ' The key is saved with a space but read and listed below as LastFolder, so spaces are
        ' expected to be dropped from keys.
        ClsGlobal.SaveSetting("PhotoPrinter", "Paths", "Last Folder", "C:\Bilder")
        ClsGlobal.SaveSetting("PhotoPrinter", "Paths", "ThumbSize", "128")
        Assert.Equal("C:\Bilder", ClsGlobal.GetSetting("PhotoPrinter", "Paths", "LastFolder"))
        ' A missing section gives back the default passed as fourth argument.
        Assert.Equal("x", ClsGlobal.GetSetting("PhotoPrinter", "Missing", "ThumbSize", "x"))
        ' The keys of one section are expected in the order they were saved.
        Assert.Equal({"LastFolder", "ThumbSize"}, ClsGlobal.EnumSetting("PhotoPrinter", "Paths"))
        ClsGlobal.DeleteSetting("PhotoPrinter", "Paths", "ThumbSize")
        ' After deletion the three-argument form yields an empty string.
        Assert.Equal("", ClsGlobal.GetSetting("PhotoPrinter", "Paths", "ThumbSize"))
    End Sub

    <Fact> Public Sub GetLang_ReturnsTextUntilLanguageChanges_ThenTranslation()
        ' With no language document loaded and German active, the German text comes back
        ' unchanged.
        Assert.Equal("Ändern", ClsGlobal.GetLang("Change", "Ändern", "general"))
        Dim d As New XmlDocument
        ' The lookup key is the English text without spaces: "Change It" is found under ChangeIt.
        d.LoadXml("<root><general><ChangeIt><English>change</English></ChangeIt></general></root>")
        ClsGlobal.LangSettings = d
        ClsGlobal.Language = "English"
        Try
            ' Capitalised, and the German original is kept beside it.
            Assert.Equal("Change", ClsGlobal.GetLang("Change It", "Ändern", "general"))
            Assert.Equal("Ändern", d.SelectSingleNode("/root/general/ChangeIt/Deutsch").InnerText)
        Finally
            ClsGlobal.Language = "Deutsch"
            ' _lastLanguage is a private static, reached by reflection so that it matches Language
            ' again for the tests that follow.
            GetType(ClsGlobal).GetField("_lastLanguage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, "Deutsch")
        End Try
    End Sub

    <Fact> Public Sub InitLang_KeepsTheValueOfANumericUpDown()
        Dim d As New XmlDocument
        ' The document holds "256" as English text under the control's name; InitLang must not
        ' write it into the control's Value.
        d.LoadXml("<root><frmSettings2><nudThumbs><English>256</English></nudThumbs></frmSettings2></root>")
        ClsGlobal.LangSettings = d
        Dim nud As New NumericUpDown With {.Name = "nudThumbs", .Maximum = 512, .Value = 128}
        Dim f As Control = New Form With {.Name = "frmSettings2"}
        f.Controls.Add(nud)
        ClsGlobal.Language = "English"
        Try
            ClsGlobal.InitLang(f)
            ' NumericUpDown.Value is a Decimal, hence the D suffix on 128.
            Assert.Equal(128D, nud.Value)
        Finally
            ClsGlobal.Language = "Deutsch"
            GetType(ClsGlobal).GetField("_lastLanguage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, "Deutsch")
            f.Dispose()
        End Try
    End Sub

    <Fact> Public Sub SaveLangSetting_OverwritesOnlyAsAnswered()
        Dim d As New XmlDocument
        d.LoadXml("<root><general><Key><English>old</English></Key></general></root>")
        ClsGlobal.LangSettings = d
        ' alwaysno is a stored answer: the overwrite is skipped without showing the dialog.
        ClsGlobal.LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.alwaysno
        ClsGlobal.SaveLangSetting("Key", "new", "general", "English", True)
        Assert.Equal("old", d.SelectSingleNode("//English").InnerText)
        ClsGlobal.LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.undefined
        ' The timer clicks Always once the next call shows the dialog; err() returns any exception
        ' raised by that click.
        Dim err = WhenShown(Of dlgYesNoAlways)(Sub(f) CType(f.Controls("btnAlways"), Button).PerformClick())
        ClsGlobal.SaveLangSetting("Key", "new", "general", "English", True)
        Assert.Null(err())
        ' The click is kept as alwaysyes in the same field the first half set to alwaysno.
        Assert.Equal(dlgYesNoAlways.enumYesNoAlways.alwaysyes, ClsGlobal.LangYesNoAlw)
        Assert.Equal("new", d.SelectSingleNode("//English").InnerText)
    End Sub

    <Fact> Public Sub YesNoAlways_CanAskAgain()
        ' One dialog object is shown twice to prove Alert works again after a first answer.
        Using dlg As New dlgYesNoAlways
            WhenShown(Of dlgYesNoAlways)(Sub(f) CType(f.Controls("btnNever"), Button).PerformClick())
            Assert.Equal(dlgYesNoAlways.enumYesNoAlways.alwaysno, dlg.Alert("1?"))
            ' Closing the window without a button counts as Cancel.
            WhenShown(Of dlgYesNoAlways)(Sub(f) f.Close())
            Assert.Equal(dlgYesNoAlways.enumYesNoAlways.Cancel, dlg.Alert("2?"))
        End Using
    End Sub

    <Fact> Public Sub UndoRedo_AddAndRemoveByItemAndPath()
        ' Undo and Redo are shared lists, emptied so the counts below hold.
        ClsGlobal.Undo.Clear() : ClsGlobal.Redo.Clear()
        Dim changed As Integer
        Dim h As ClsGlobal.UndoChangedEventHandler = Sub(s, e) changed += 1
        AddHandler ClsGlobal.UndoChanged, h
        Dim lvi As New ListViewItem("a.jpg") With {.Name = "C:\a.jpg"}
        Dim ci As New CheckedItem(lvi)
        ' The crop entry becomes the parent of the third entry, which belongs to another list
        ' item.
        Dim parent = ClsGlobal.AddToUndo("C:\a.jpg", "C:\a.jpg.~BAK0", "Crop", clsUndo.EnumActionType.Crop, lvi)
        ClsGlobal.AddToUndo("C:\b.jpg", "", "Rename", clsUndo.EnumActionType.Rename, lvi)
        ClsGlobal.AddToUndo("C:\c.jpg", "", "Edit", clsUndo.EnumActionType.Edit, New ListViewItem, Nothing, parent)
        RemoveHandler ClsGlobal.UndoChanged, h
        ' One UndoChanged event for each of the three AddToUndo calls, the child entry included.
        Assert.Equal(3, changed)
        ' ci wraps the same lvi as the crop and rename entries, so it is found.
        Assert.True(ClsGlobal.Undo.ContainsCheckedItem(ci))
        Assert.True(ClsGlobal.RemoveFromUndoRedo(ci))
        ' Only the crop entry of this item goes; the rename stays.
        Assert.Equal(clsUndo.EnumActionType.Rename, ClsGlobal.Undo.Single.ActionType)

        Dim dir = TmpDir(), bak = Path.Combine(dir, "x.jpg.~BAK0")
        ' The backup must exist on disk so DeleteBakFiles has a file to remove.
        File.WriteAllText(bak, "")
        ClsGlobal.AddToRedo(Path.Combine(dir, "x.jpg"), bak, "Edit", clsUndo.EnumActionType.Edit)
        ClsGlobal.AddToRedo("D:\y.jpg", "", "Edit", clsUndo.EnumActionType.Edit)
        ' RemoveFromRedo takes a folder and drops the entry whose original lies in it; the entry
        ' on drive D stays.
        Assert.True(ClsGlobal.RemoveFromRedo(dir))
        Assert.Equal("D:\y.jpg", ClsGlobal.Redo.Single.OrigPath)
        ClsGlobal.gStatusProgressbar = New ClsGlobal.NonErrorToolStripProgressBar(New ToolStripProgressBar)
        ClsGlobal.DeleteBakFiles()
        Assert.False(File.Exists(bak))
    End Sub

    <Fact> Public Sub FileHelpers_NumberFreeNames()
        Dim dir = TmpDir(), f = Path.Combine(dir, "a.jpg")
        File.WriteAllText(f, "")
        File.WriteAllText(f & ".~BAK0", "")
        ' With a.jpg.~BAK0 taken, the next backup name counts on to ~BAK1.
        Assert.Equal(f & ".~BAK1", ClsGlobal.GetBackPath(f))
        ' The number goes before the extension: a.jpg becomes a0.jpg.
        Assert.Equal(Path.Combine(dir, "a0.jpg"), ClsGlobal.GetcopyPath(dir, "a.jpg", False))
        ' "tmp" and a number are put before the extension of the given name.
        Assert.Equal("atmp0.jpg", Path.GetFileName(ClsGlobal.getTmpFile(f)))
        Directory.CreateDirectory(Path.Combine(dir, "Kopie 0 von S"))
        ' "Kopie 0 von S" already exists, so the next free copy folder is number 1.
        Assert.Equal(Path.Combine(dir, "Kopie 1 von S"), ClsGlobal.GetcopyDir(dir, "S"))
    End Sub

    <Fact> Public Sub Number_RenumbersOnlyThePrefix()
        ' The five-digit prefix is replaced by 12, padded to 00012; the 2020 inside the name
        ' stays.
        Assert.Equal("_00012_Urlaub_2020.jpg", ClsGlobal.Number(12, "_00007_Urlaub_2020.jpg"))
        ' With True as third argument the prefix is removed instead of renumbered.
        Assert.Equal("Urlaub_2020.jpg", ClsGlobal.Number(0, "_00007_Urlaub_2020.jpg", True))
    End Sub

    <Fact> Public Sub InitCMenu_MovesEveryItem()
        Dim src As New ToolStripMenuItem("Edit"), dest As New ContextMenuStrip
        src.DropDownItems.Add("Copy") : src.DropDownItems.Add("Paste")
        ' Items are moved, not copied: the source ends empty and the context menu holds both.
        ClsGlobal.InitCMenu(src.DropDownItems, dest.Items)
        Assert.Equal({0, 2}, {src.DropDownItems.Count, dest.Items.Count})
    End Sub

    <Fact> Public Sub ErrorText_NamesPlaceAndCauses()
        Dim ex As New ApplicationException("outer", New IOException("inner"))
        Dim s = clsErrorHandling.MakeErrText(ex, "clsTest.Run", True)
        ' A heading with the place, then type and message of the exception and of each inner one;
        ' newlines are turned into CR LF so the check holds on any platform.
        Assert.Equal("Error in clsTest.Run" & vbCrLf & "ApplicationException: outer" & vbCrLf & "IOException: inner" & vbCrLf, s.Replace(Environment.NewLine, vbCrLf))
        ' Called without place and flag, the text is expected to carry a "Status: " part.
        Assert.Contains("Status: ", clsErrorHandling.MakeErrText(ex))
    End Sub
End Class
