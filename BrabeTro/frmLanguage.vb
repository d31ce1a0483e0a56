Imports LibBrabeTro

''' <summary>
''' Lets the user choose the program's language (first start, from frmInfo). The options carry the
''' language name in Tag, like the main form's language menu items "mnuLang" + language.
''' </summary>
Public Class frmLanguage
    Implements IFrmLang

    Private Sub frmLanguage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        optLangGerman.Checked = (ClsGlobal.Language = CStr(optLangGerman.Tag))
        optLangEnglish.Checked = (ClsGlobal.Language = CStr(optLangEnglish.Tag))
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim NewLanguage As String = CStr(If(optLangEnglish.Checked, optLangEnglish.Tag, optLangGerman.Tag))
        ' Setting the current language again throws, so only a change is stored.
        If NewLanguage <> ClsGlobal.Language Then
            ClsGlobal.Language = NewLanguage
            My.Forms.frmMain.ResetLangMenu()
            Dim m As ToolStripMenuItem = TryCast(My.Forms.frmMain.mnuLanguage.DropDownItems("mnuLang" & NewLanguage), ToolStripMenuItem)
            If m IsNot Nothing Then m.Checked = True
            frmInfo.Initlang()
            Initlang()
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        If Language <> "" Then ClsGlobal.Language = Language
        ClsGlobal.InitLang(Me)
        Me.Text = ClsGlobal.GetLang("frmLanguageTitle", "Sprache", Me)
        lblLanguage.Text = ClsGlobal.GetLang("lblLanguage", "Bitte wählen Sie die Sprache des Programms:", Me)
        Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language = "Deutsch", ".", ClsGlobal.Language & ".") & "chm"
    End Sub
End Class
