' Print preview window that drives the preview control PPC and keeps frmMain's print settings in
' step with it. The paging buttons move PPC.StartPage. enableButtons enables or disables them
' against frmMain.NumPages, and SetPageCaption puts the page number in the title. The settings and
' page-setup dialogs write their choices back to frmMain and, where needed, reset PPC to the first
' page of all pages and regenerate the preview. Window bounds are restored from the stored
' "PreviewBounds" setting on load and saved again on close.
Imports System.Drawing.Printing
Imports LibBrabeTro

Public Class frmPrintPreview
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' An empty Language keeps the current global language. Otherwise the new language is stored
    ''' first, so InitLang and the help namespace below both use it.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        If (Language <> "") Then
            LibBrabeTro.ClsGlobal.Language(True) = Language
        End If
        LibBrabeTro.ClsGlobal.InitLang(Me, 0, "")
        ' The help file name depends on the language: "Deutsch" gives "BrabeTro.chm", any other
        ' language X gives "BrabeTro.X.chm".
        Me.Help.HelpNamespace = "BrabeTro" & If(LibBrabeTro.ClsGlobal.Language(True) = "Deutsch", ".", LibBrabeTro.ClsGlobal.Language(True) & ".") & "chm"

    End Sub

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    Private Sub btnSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSettings.Click
        Try
            Dim vRet As Windows.Forms.DialogResult = frmSettings.ShowDialog()
            If (vRet = DialogResult.OK) Then

                'Wenn Bilder neu gerendert werden müssen (Skalierung usw.), 
                'dann Startpage im Preview auf 0 und StartPage im Dokument auf 0, Bereich auf Alle Seiten, Ausdruck aktualisieren
                If (frmSettings.Changed) Then

                    ' SetPageCaption shows StartPage plus FromPage, so StartPage must be back at 0
                    ' before the caption is refreshed.
                    PPC.StartPage() = 0
                    PPC.Document.PrinterSettings.PrintRange() = PrintRange.AllPages
                    PPC.InvalidatePreview()
                    SetPageCaption()

                End If

                ' A fixed picture count goes into picsPerPage; otherwise picsPerPage is set to -1
                ' and the chosen height and width are stored instead.
                If (frmSettings.optPrintNumber.Checked = True) Then
                    frmMain.picsPerPage = CInt(frmSettings.nudPicsPerPage.Value)

                Else
                    frmMain.picsPerPage = -1
                    frmMain.PrintHeight = CSng(frmSettings.nudPicHeight.Value)
                    frmMain.PrintWidth = CSng(frmSettings.nudPicWidth.Value)
                End If

                frmMain.blnFitToPage = frmSettings.chkFitToPage.Checked
            End If
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
        Finally

        End Try
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        ' Printing runs through frmMain's own print menu handler, so the preview has no print
        ' logic of its own.
        frmMain.PrintToolStripMenuItem_Click(sender, e)

        'Damit nur die ausgewählten Bilder nach dem Ausdruck gedruckt werden
        frmMain.ResetPrintPages()
        'Durch den Async. Ausdruck wird das PreviewDokument geschlossen, so dass wir den Event PrintPage nicht auswerten können
        'wir laden das Dokument daher nochmals in das Preview Control damit wird der Event ausgelöst
        PPC.InvalidatePreview()
    End Sub

    Private Sub nudColumns_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudColumns.ValueChanged
        PPC.Columns = CInt(nudColumns.Value)

    End Sub
    Private Sub btnPgLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPgLeft.Click

        ' Paging back stops at page 0, where the left button is disabled instead; enableButtons
        ' then recomputes both buttons.
        If (PPC.StartPage > 0) Then
            PPC.StartPage() -= 1
            'Den Titel mit der Seitennummer setzen
            SetPageCaption()
        Else
            btnPgLeft.Enabled = False
        End If
        enableButtons()

    End Sub
    Private Sub enableButtons()
        ' Paging right is allowed only below the last index NumPages - 1. With 3 pages, StartPage
        ' 0 and 1 enable the button and 2 disables it.
        If (PPC.StartPage < frmMain.NumPages - 1) Then
            btnPgRight.Enabled = True
        Else
            btnPgRight.Enabled = False
        End If

        If (PPC.StartPage > 0) Then
            btnPgLeft.Enabled = True
        Else
            btnPgLeft.Enabled = False
        End If
    End Sub
    Private Sub SetPageCaption()
        Dim intPage As Integer
        ' StartPage is offset by the document's FromPage, so StartPage 2 with FromPage 1 gives a
        ' caption of "Page 3".
        intPage = PPC.StartPage + PPC.Document.PrinterSettings.FromPage
        Me.Text = LibBrabeTro.ClsGlobal.GetLang("Page", "Seite", Me) & " " & intPage
    End Sub
    Private Sub btnPgRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPgRight.Click
        ' This uses the same upper bound as enableButtons, so a click on the last page changes
        ' nothing.
        If (frmMain.NumPages - 1 > PPC.StartPage) Then
            PPC.StartPage() += 1
            btnPgLeft.Enabled = True
            SetPageCaption()

        End If
        enableButtons()
    End Sub

    ''' <summary>
    ''' The buttons are recomputed whenever the window is activated, so they follow frmMain.NumPages
    ''' at that moment.
    ''' </summary>
    Private Sub frmPrintPreview_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        enableButtons()
    End Sub

    Private Sub frmPrintPreview_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' The bounds are stored as Rectangle.ToString text, the same form that load passes as its
        ' default.
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "PreviewBounds", Me.Bounds.ToString)
    End Sub

    Private Sub frmPrintPreview_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' This first title is replaced by SetPageCaption once StartPage has been reset below.
        Text = ClsGlobal.GetLang("Page", "Seite", Me) & " " & PPC.StartPage + 1
        PPC.AutoZoom = True
        Dim strBounds As String
        Dim rectBounds As Rectangle
        ' The current bounds act as the default, so without a stored value the window keeps its
        ' designed size.
        strBounds = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "PreviewBounds", Me.Bounds.ToString, "")
        rectBounds = ClsGlobal.strBoundsToRect(strBounds)
        Debug.Print(strBounds)
        Debug.Print(rectBounds.ToString)

        Me.Bounds = rectBounds

        PPC.InvalidatePreview()
        PPC.StartPage() = 0
        SetPageCaption()
        enableButtons()
        ' Called without an argument, so the current global language is applied unchanged.
        Initlang()
    End Sub

    Private Sub btnPageSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPageSetup.Click
        'Seiteneinrichtung usw.
        If (frmMain.PageSetup() = Windows.Forms.DialogResult.OK) Then
            ' This is the same reset as after a changed settings dialog, because a new page setup
            ' changes the page layout.
            PPC.StartPage() = 0
            PPC.Document.PrinterSettings.PrintRange() = PrintRange.AllPages
            PPC.InvalidatePreview()
            SetPageCaption()

        End If
    End Sub

    Private Sub bntClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntClose.Click
        Me.Close()
    End Sub
End Class
