' Shows the program's info dialog: a centred version label, language radio buttons, link buttons
' and checkboxes for shell integration. On first load it may open the language dialog modally, and
' on every load it reloads the checkboxes from stored settings. Changing the language or a
' checkbox goes through the main form held in lfrmMain, so that property must be set before those
' events fire. Initlang refreshes the captions only when the global language has changed since its
' last run.
Option Strict Off
Option Explicit On
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Friend Class frmInfo
    Implements LibBrabeTro.IFrmLang
    Dim _frmMain As frmMain
    ''' <summary>
    ''' Set on the first Load, so later Loads skip the version layout and the language prompt.
    ''' </summary>
    Friend Initialized As Boolean
    Friend blnCallInitLang As Boolean
    Friend blnAboutClicked As Boolean
    ''' <summary>
    ''' When True, the first Load opens the language dialog modally before the form is shown.
    ''' </summary>
    Friend blnShowLanguage As Boolean
    Private Sub Befehl1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub cmdHome_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim Index As Short = eventSender.Tag
        On Error GoTo ErrHandler
        gStatus = "frmInfo.cmdHome_Click Start"
        Select Case Index
            Case 0
                System.Diagnostics.Process.Start("http://help.example/" & If(Language = "Deutsch", "", "Help_" & Language & "/") & "")
            Case 1
                System.Diagnostics.Process.Start("mailto:support@mail.example")
        End Select
        Exit Sub
ErrHandler:
        Dim strError As String = "Status: " & gStatus & vbCrLf & "Fehler in frmInfo.cmdHome_Click" & vbCrLf & clsErrorHandling.MakeErrText(Err)
        If MsgBox(strError, MsgBoxStyle.Critical + MsgBoxStyle.AbortRetryIgnore, "Fehler! in Programmversion " & AppVersion) = MsgBoxResult.Abort Then
            End
        End If
        gLog.WriteEntry(strError, TraceEventType.Error)
        gStatus = "xxxErrHandler"
        Exit Sub
    End Sub

    Private Sub frmInfo_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Leave

    End Sub

    Private Sub frmInfo_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        If Initialized = False Then
            Initialized = True
            lblVersion.Text = AppVersion & Chr(169)
            ' Centres the label with integer division, e.g. a 400-wide form and a 120-wide label
            ' give Left = 140.
            lblVersion.Left = (Me.Width - lblVersion.Width) \ 2
            If blnShowLanguage = True Then
                frmLanguage.ShowDialog()
            End If
        End If
        ' Reread on every Load, and each missing setting falls back to the string "False", which
        ' CBool turns into unchecked.
        chkAutoPlay.Checked = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RegAutoPlay", CStr(False), ""))
        chkShellExt.Checked = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RegShellExt", CStr(False), ""))
        chkSendTo.Checked = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RegSendTo", CStr(False), ""))
        ChkAddLink.Checked = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RegDesktopLink", "False", ""))
    End Sub

    ''' <summary>
    ''' The language last applied by Initlang, so a repeat call with the same language returns
    ''' early.
    ''' </summary>
    Private strLang As String
    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        ' A non-empty argument replaces the global language before the comparison, so passing the
        ' current language still does nothing.
        If Language <> "" Then
            ClsGlobal.Language = Language
        End If
        If strLang = ClsGlobal.Language Then
            Exit Sub
        End If
        ' An empty global language is treated as German.
        If ClsGlobal.Language = "Deutsch" OrElse ClsGlobal.Language = "" OrElse Language = "Deutsch" Then
            optLangGerman.Checked = True
        ElseIf ClsGlobal.Language = "English" OrElse Language = "English" Then
            optLangEnglish.Checked = True
        Else
            ' An unknown language only shows a message; the captions and help file are still set
            ' for it below.
            MsgBox(GetLang("unknownlanguage", "Sprache unbekannt", "general") & ClsGlobal.Language)
        End If
        ClsGlobal.InitLang(Me, 0, "")
        ' German uses "BrabeTro.chm"; English gives "BrabeTroEnglish.chm".
        Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language = "Deutsch", ".", "" & ClsGlobal.Language & ".") & "chm"
        strLang = ClsGlobal.Language
    End Sub


    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested
    End Sub

    Friend Sub optLang_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optLangGerman.Click, optLangEnglish.Click
        Dim RadioButton As System.Windows.Forms.RadioButton = sender 'Cast
        ' Tag holds the language name, and acting only when the button is checked and the name
        ' differs keeps the unchecking button's event from doing anything.
        If RadioButton.Checked AndAlso Language <> CStr(RadioButton.Tag) Then
            Language = CStr(RadioButton.Tag)
            _frmMain.ResetLangMenu()
            ' Needs a main-menu item named "mnuLang" plus the language; if none exists the lookup
            ' gives Nothing and setting Checked throws.
            CType(_frmMain.mnuLanguage.DropDownItems("mnuLang" & Language), System.Windows.Forms.ToolStripMenuItem).Checked = True
            ' When set, the main form's Initlang is called; otherwise this form and the language
            ' dialog refresh their own captions.
            If blnCallInitLang = True Then
                _frmMain.Initlang()
            Else
                Initlang()
                frmLanguage.Initlang()
            End If
        End If
    End Sub

    Private Sub frmInfo_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

    End Sub

    Private Sub _cmdHome_1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cmdHome_1.Click
        Mailto("support@mail.example", "BrabeTro" & AppVersion, "", Nothing, Nothing, False)
    End Sub

    Private Sub _cmdHome_0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cmdHome_0.Click
        System.Diagnostics.Process.Start("http://photoprinter.example/")
    End Sub

    Private Sub btnDonate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDonate.Click
        System.Diagnostics.Process.Start("http://donate.example/")
    End Sub

    Private Sub llblSykpe_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblSykpe.LinkClicked
        System.Diagnostics.Process.Start("skype://photo_helper")
    End Sub

    Private Sub chkShellExt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShellExt.Click
        ' Click fires after the box has toggled, so Checked is already the user's new choice.
        If chkShellExt.Checked = True Then
            _frmMain.mnuRegisterShellExtension_Click(Nothing, Nothing)
        Else
            _frmMain.mnuRemoveShellExtension_Click(Nothing, Nothing)
        End If
        ' Tag = True marks that the user changed this option in the dialog.
        chkShellExt.Tag = True
    End Sub

    Private Sub chkSendTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSendTo.Click
        If chkSendTo.Checked = True Then
            ' The box keeps the result of RegisterSendTO, so it unchecks itself if registration
            ' returns False.
            chkSendTo.Checked = _frmMain.RegisterSendTO(True)
        Else
            _frmMain.UnRegisterSendTO()
        End If
        chkSendTo.Tag = True
    End Sub

    Private Sub ChkAddLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkAddLink.Click
        If ChkAddLink.Checked = True Then
            If MessageBox.Show(GetLang("AddLinkToDesktop", "Möchten Sie einen Link für das Programm auf den Desktop kopieren?", Me), "Link", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                clsCreateDesktopLink.CreateDesktopLink()
                ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RegDesktopLink", CStr(True))
            Else
                ' Declining the prompt reverts the box and stores False, so the next Load shows it
                ' unchecked.
                ChkAddLink.Checked = False
                ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "RegDesktopLink", CStr(False))
            End If
        End If
        ChkAddLink.Tag = True
    End Sub

    Private Sub chkAutoPlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoPlay.Click
        If chkAutoPlay.Checked = True Then
            _frmMain.mnuAddAutoPlayHandler_Click(Nothing, Nothing)
        Else
            _frmMain.mnuRemoveAutoPlayHandler_Click(Nothing, Nothing)
        End If
        chkAutoPlay.Tag = True
    End Sub

    ''' <summary>
    ''' Must be assigned before any language or checkbox event, because those handlers call into
    ''' this form.
    ''' </summary>
    Public Property lfrmMain() As frmMain
        Get
            Return _frmMain
        End Get
        Set(ByVal value As frmMain)
            _frmMain = value
        End Set
    End Property
End Class
