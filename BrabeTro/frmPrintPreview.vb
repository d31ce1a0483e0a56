' A print preview window that drives a preview control (PPC) whose pages come from frmMain. The
' page buttons move PPC.StartPage one page at a time, enableButtons sets which arrows are usable
' from frmMain.NumPages, and SetPageCaption shows the current page in the title. Accepted settings
' or page setup changes send the preview back to the first page of the whole range and redraw it.
' Window bounds are saved on close and restored on load under the same "PreviewBounds" key.
Imports LibBrabeTro

Public Class frmPrintPreview
    Implements IFrmLang

    ''' <summary>
    ''' An empty Language keeps the current language but still reapplies the form texts and the help
    ''' file.
    ''' </summary>
    Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        If Language <> "" Then
            ClsGlobal.Language(True) = Language
        End If
        Call ClsGlobal.InitLang(Me)
        ' Help file by language, e.g. "Deutsch" gives "BrabeTro.chm" and "English" gives
        ' "BrabeTro.English.chm".
        Help.HelpNamespace = "BrabeTro" & IIf(ClsGlobal.Language(True) = "Deutsch", ".", "." & ClsGlobal.Language(True) & ".") & "chm"
    End Sub


    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
    End Sub
    Private Sub btnSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSettings.Click
        Try
            ' Only OK is handled, so a cancelled dialog leaves the preview and frmMain's print
            ' values unchanged.
            Select Case frmSettings.ShowDialog()
                Case Windows.Forms.DialogResult.OK
                    ' The preview is reset to page 0 over all pages only when the settings report
                    ' a change, so the caption and arrows match the regenerated pages.
                    If frmSettings.Changed Then
                        PPC.StartPage = 0
                        PPC.Document.PrinterSettings.PrintRange = Printing.PrintRange.AllPages
                        PPC.InvalidatePreview()
                        SetPageCaption()
                    End If
                    ' A picsPerPage of -1 selects layout by fixed picture height and width instead
                    ' of a picture count.
                    If frmSettings.optPrintNumber.Checked Then
                        frmMain.picsPerPage = CInt(frmSettings.nudPicsPerPage.Value)
                    Else
                        frmMain.picsPerPage = -1
                        frmMain.PrintHeight = CSng(frmSettings.nudPicHeight.Value)
                        frmMain.PrintWidth = CSng(frmSettings.nudPicWidth.Value)
                    End If
                    frmMain.blnFitToPage = frmSettings.chkFitToPage.Checked
            End Select
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
        Finally
        End Try
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        ' Printing goes through the main form's handler, and its page state is reset before the
        ' preview is redrawn from it.
        frmMain.PrintToolStripMenuItem_Click(sender, e)
        Call frmMain.ResetPrintPages()
        PPC.InvalidatePreview()
    End Sub

    Private Sub nudColumns_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudColumns.ValueChanged
        PPC.Columns = CInt(nudColumns.Value)
    End Sub

    Private Sub nudRows_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudRows.ValueChanged
        PPC.Rows = CInt(nudRows.Value)
    End Sub

    Private Sub btnPgLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPgLeft.Click
        ' Already on the first page, the left arrow is disabled; enableButtons then applies the
        ' same rule.
        If PPC.StartPage > 0 Then
            PPC.StartPage -= 1
            SetPageCaption()
        Else
            btnPgLeft.Enabled = False
        End If
        enableButtons()
    End Sub

    Private Sub enableButtons()
        ' Right stays enabled while StartPage is below the last index. With NumPages 3, StartPage
        ' 1 enables it and StartPage 2 disables it.
        If PPC.StartPage < frmMain.NumPages - 1 Then
            btnPgRight.Enabled = True
        Else
            btnPgRight.Enabled = False
        End If
        If PPC.StartPage > 0 Then
            btnPgLeft.Enabled = True
        Else
            btnPgLeft.Enabled = False
        End If
    End Sub

    Private Sub SetPageCaption()
        ' The shown number is offset by the printer's FromPage, so StartPage 2 with FromPage 1
        ' reads "Page 3".
        Text = ClsGlobal.GetLang("Page", "Seite", Me) & " " & CStr(PPC.StartPage + PPC.Document.PrinterSettings.FromPage)
    End Sub

    Private Sub btnPgRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPgRight.Click
        If frmMain.NumPages - 1 > PPC.StartPage Then
            PPC.StartPage += 1
            btnPgLeft.Enabled = True
            SetPageCaption()
        End If
        enableButtons()
    End Sub

    Private Sub frmPrintPreview_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        enableButtons()
    End Sub

    Private Sub frmPrintPreview_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Bounds are stored as rectangle text that strBoundsToRect parses on the next load.
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "PreviewBounds", Me.Bounds.ToString)
    End Sub

    Private Sub frmPrintPreview_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This provisional title is replaced by SetPageCaption once StartPage is reset below.
        Text = ClsGlobal.GetLang("Page", "Seite", Me) & " " & CStr(PPC.StartPage + 1)
        PPC.AutoZoom = True
        ' The current bounds act as the default, so the window keeps its designed size when
        ' nothing has been saved yet.
        Me.Bounds = ClsGlobal.strBoundsToRect(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "PreviewBounds", Me.Bounds.ToString, ""))
        PPC.InvalidatePreview()
        PPC.StartPage = 0
        SetPageCaption()
        enableButtons()
        Call Initlang("")
    End Sub

    Private Sub btnPageSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPageSetup.Click
        ' Only an accepted page setup resets the preview to the first page of all pages.
        If frmMain.PageSetup() = Windows.Forms.DialogResult.OK Then
            PPC.StartPage = 0
            PPC.Document.PrinterSettings.PrintRange = Printing.PrintRange.AllPages
            PPC.InvalidatePreview()
            SetPageCaption()
        End If
    End Sub

    Private Sub bntClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntClose.Click
        Me.Close()
    End Sub
End Class
