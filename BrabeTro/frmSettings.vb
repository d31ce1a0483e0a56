''' <summary>
''' Lets the user change the main form's print settings in place: the combobox handlers write each
''' choice straight into frmMain.PrintDocument1 and set a flag when the value differs from a
''' snapshot taken on Load. Load saves that snapshot, fills the printer list and calls
''' refreshSettings, which rebuilds the paper size, resolution, source and duplex lists from the
''' current printer. _Initializing makes the combobox handlers ignore events while Load fills and
''' selects these lists. Choosing another printer rebuilds the dependent lists. Cancel writes back
''' only the flagged printer settings, and Changed reports whether any flag is set.
''' </summary>
Public Class frmSettings
    Implements LibBrabeTro.IFrmLang
    ''' <summary>
    ''' The flags mark which settings differ from their starting point. Changed combines them, and
    ''' Cancel reads the printer-related ones to decide what to restore.
    ''' </summary>
    Private _blnPaperSizeChanged As Boolean
    Private _blnPrinterResChanged As Boolean
    Private _blnPrinterChanged As Boolean
    Private _blnPaperSourceChanged As Boolean
    Private _blnPicsPerPageChanged As Boolean
    Private _blnFitToPageChanged As Boolean
    Private _blnMarginsChanged As Boolean
    Private _blnDuplexChanged As Boolean
    Private _blnPrintingModeChanged As Boolean
    ''' <summary>
    ''' Combines all nine flags with Or, so one changed setting is enough to make this True.
    ''' </summary>
    ReadOnly Property Changed As Boolean
        Get
            Return _blnDuplexChanged Or _blnPaperSizeChanged Or _
                _blnPaperSourceChanged Or _blnPrinterChanged Or _
                _blnPrinterResChanged Or _blnFitToPageChanged Or _
                _blnMarginsChanged Or _blnPicsPerPageChanged Or _
                _blnPrintingModeChanged
        End Get
    End Property
    ''' <summary>
    ''' These values are captured on Load. The handlers compare against them to set the flags, and
    ''' Cancel writes them back.
    ''' </summary>
    Private _defPrinter As String
    Private _defRes As Drawing.Printing.PrinterResolution
    Private _defPaperSize As Drawing.Printing.PaperSize
    Private _defPaperSource As Drawing.Printing.PaperSource
    Private _defPageMargins As Drawing.Printing.Margins
    Private _defDuplex As Drawing.Printing.Duplex
    Private _defPrintSize As Boolean
    ''' <summary>
    ''' True only while Load runs. The combobox handlers exit early while it is set, so filling and
    ''' preselecting the lists does not count as a user change.
    ''' </summary>
    Private _Initializing As Boolean

    ''' <summary>
    ''' A non-empty Language is stored as the current language before the form's texts are
    ''' localized. An empty string keeps the current language.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        If Language <> "" Then
            LibBrabeTro.ClsGlobal.Language(True) = Language
        End If
        LibBrabeTro.ClsGlobal.InitLang(Me, 0, "")

        ' Deutsch uses the base help file: "Deutsch" gives "BrabeTro.chm", while "English" would
        ' give "BrabeTro.English.chm".
        Help.HelpNamespace = "BrabeTro" & _
            If(LibBrabeTro.ClsGlobal.Language(True) = "Deutsch", ".", _
                "." & LibBrabeTro.ClsGlobal.Language(True) & ".") & "chm"
    End Sub
    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    Private Sub frmSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs first so the labels already hold their translated text when the unit suffix is
        ' appended below.
        Initlang()
        _Initializing = True

        'initialize backup variables
        If frmMain.PrintDocument1.PrinterSettings.CanDuplex Then
            _defDuplex = frmMain.PrintDocument1.PrinterSettings.Duplex
            cbDuplex.Enabled = True
        Else
            'disable duplex option if printer cant handle it
            cbDuplex.Enabled = False
        End If
        _defPrinter = frmMain.PrintDocument1.PrinterSettings.PrinterName
        _defRes = frmMain.PrintDocument1.DefaultPageSettings.PrinterResolution
        _defPaperSize = frmMain.PrintDocument1.DefaultPageSettings.PaperSize
        _defPaperSource = frmMain.PrintDocument1.DefaultPageSettings.PaperSource
        _defPageMargins = frmMain.PrintDocument1.DefaultPageSettings.Margins
        _defDuplex = frmMain.PrintDocument1.PrinterSettings.Duplex
        ' This is the baseline for optPrintSize_CheckedChanged, which uses it to decide whether
        ' the printing mode has changed.
        _defPrintSize = optPrintSize.Checked

        'no settings have been changed
        _blnPaperSizeChanged = False
        _blnPaperSourceChanged = False
        _blnPrinterChanged = False
        _blnPrinterResChanged = False
        _blnDuplexChanged = False
        _blnPrintingModeChanged = False
        _blnFitToPageChanged = False

        'fill printers combobox
        cbPrinter.BeginUpdate()
        cbPrinter.Items.Clear()
        Dim sPrinter As String
        ' InstalledPrinters yields printer names as strings. refreshSettings then selects the
        ' current printer by matching one of these names.
        For Each sPrinter In Drawing.Printing.PrinterSettings.InstalledPrinters
            cbPrinter.Items.Add(sPrinter) 'populate the printers combobox
        Next sPrinter
        cbPrinter.EndUpdate()

        'load print settings
        refreshSettings()

        'if not metric append inch to printing dimension labels
        If Globalization.RegionInfo.CurrentRegion.IsMetric Then
            With Me.Label6
                .Text = .Text & " (cm)"
            End With
            With Me.Label7
                .Text = .Text & " (cm)"
            End With
        Else
            With Me.Label6
                .Text = .Text & " (inch)"
            End With
            With Me.Label7
                .Text = .Text & " (inch)"
            End With
        End If
        _Initializing = False
    End Sub

    ''' <summary>
    ''' Rebuilds each list in the order of the current printer's collections, so a combobox index
    ''' equals the index in PaperSizes, PrinterResolutions or PaperSources. The handlers rely on
    ''' this when they look up entries by SelectedIndex. It is called on Load, after a printer
    ''' change and after the extended print dialog.
    ''' </summary>
    Private Sub refreshSettings()
        'update current printer
        cbPrinter.Text = frmMain.PrintDocument1.PrinterSettings.PrinterName

        'fill paperSize combobox and set
        cbPaperSize.BeginUpdate()
        cbPaperSize.Items.Clear()
        Dim docPaperSize As Drawing.Printing.PaperSize
        For Each docPaperSize In frmMain.PrintDocument1.PrinterSettings.PaperSizes
            cbPaperSize.Items.Add(docPaperSize.PaperName)
        Next docPaperSize
        ' Selects the current paper size by its name.
        cbPaperSize.Text = frmMain.PrintDocument1.DefaultPageSettings.PaperSize.PaperName
        cbPaperSize.EndUpdate()

        'fill printerResolution combobox and set
        cbPrinterResolution.BeginUpdate()
        cbPrinterResolution.Items.Clear()
        Dim docPrinterResolution As Drawing.Printing.PrinterResolution
        Dim curRes As Drawing.Printing.PrinterResolution = frmMain.PrintDocument1.DefaultPageSettings.PrinterResolution
        ' -1 means no match has been found yet. The iRes = -1 test keeps the first entry that
        ' matches Kind, X and Y.
        Dim iRes As Integer = -1
        For Each docPrinterResolution In frmMain.PrintDocument1.PrinterSettings.PrinterResolutions
            ' Several resolutions can share a Kind name (for example Custom), so the current one
            ' is selected by index, which maps to the right collection entry.
            If iRes = -1 AndAlso docPrinterResolution.Kind = curRes.Kind AndAlso _
                docPrinterResolution.X = curRes.X AndAlso docPrinterResolution.Y = curRes.Y Then
                ' Before the Add, Items.Count equals the index the new item will get.
                iRes = cbPrinterResolution.Items.Count
            End If
            cbPrinterResolution.Items.Add(docPrinterResolution.Kind.ToString)
        Next docPrinterResolution
        If iRes > -1 Then
            cbPrinterResolution.SelectedIndex = iRes
        Else
            ' If no collection entry matches, the kind name is shown as text and no item is
            ' selected.
            cbPrinterResolution.Text = curRes.Kind.ToString
        End If
        cbPrinterResolution.EndUpdate()

        'populate papersources list
        cbPaperSource.BeginUpdate()
        cbPaperSource.Items.Clear()
        Dim docPaperSource As Drawing.Printing.PaperSource
        For Each docPaperSource In frmMain.PrintDocument1.PrinterSettings.PaperSources
            cbPaperSource.Items.Add(docPaperSource.SourceName)
        Next docPaperSource
        cbPaperSource.Text = frmMain.PrintDocument1.DefaultPageSettings.PaperSource.SourceName
        cbPaperSource.EndUpdate()

        'populate duplex list
        If cbDuplex.Enabled Then
            cbDuplex.BeginUpdate()
            cbDuplex.Items.Clear()
            Dim docDuplexMode As Drawing.Printing.Duplex

            ' The items are boxed Duplex values, which is why the handler can DirectCast them
            ' back. They are displayed by name, so GetName below selects the current one.
            For Each docDuplexMode In [Enum].GetValues(GetType(Drawing.Printing.Duplex))
                cbDuplex.Items.Add(docDuplexMode)
            Next docDuplexMode
            cbDuplex.Text = [Enum].GetName(frmMain.PrintDocument1.PrinterSettings.Duplex.GetType(), frmMain.PrintDocument1.PrinterSettings.Duplex)
            cbDuplex.EndUpdate()
        End If
    End Sub

    Private Sub cbDuplex_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbDuplex.SelectedIndexChanged
        ' All the combobox handlers follow the same pattern. They skip initialization and empty
        ' selections, and they write only when the value differs. Comparing against the snapshot
        ' means that choosing the original value again clears the flag.
        If _Initializing Then Exit Sub
        If cbDuplex.SelectedIndex > -1 Then
            If Not frmMain.PrintDocument1.PrinterSettings.Duplex.Equals(DirectCast(cbDuplex.Items(cbDuplex.SelectedIndex), Drawing.Printing.Duplex)) Then
                frmMain.PrintDocument1.PrinterSettings.Duplex = DirectCast(cbDuplex.Items(cbDuplex.SelectedIndex), Drawing.Printing.Duplex)
                If frmMain.PrintDocument1.PrinterSettings.Duplex <> _defDuplex Then
                    _blnDuplexChanged = True
                Else
                    _blnDuplexChanged = False
                End If
            End If
        End If
    End Sub

    Private Sub cbPaperSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPaperSize.SelectedIndexChanged
        If _Initializing Then Exit Sub
        If cbPaperSize.SelectedIndex > -1 Then
            ' The combobox index is used directly into PaperSizes, which depends on
            ' refreshSettings filling the list in collection order.
            If Not frmMain.PrintDocument1.DefaultPageSettings.PaperSize.Equals(frmMain.PrintDocument1.PrinterSettings.PaperSizes(cbPaperSize.SelectedIndex)) Then
                frmMain.PrintDocument1.DefaultPageSettings.PaperSize = frmMain.PrintDocument1.PrinterSettings.PaperSizes(cbPaperSize.SelectedIndex)
                If Not frmMain.PrintDocument1.DefaultPageSettings.PaperSize.Equals(_defPaperSize) Then
                    _blnPaperSizeChanged = True
                Else
                    _blnPaperSizeChanged = False
                End If
            End If
        End If
    End Sub

    Private Sub cbPrinter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPrinter.SelectedIndexChanged
        If _Initializing Then Exit Sub
        If cbPrinter.SelectedIndex > -1 Then
            ' Printers are compared by name. After switching printers, the dependent lists are
            ' rebuilt because sizes, resolutions and sources come from the newly set printer.
            If Not cbPrinter.Text = frmMain.PrintDocument1.PrinterSettings.PrinterName Then
                frmMain.PrintDocument1.PrinterSettings.PrinterName = cbPrinter.Text
                If frmMain.PrintDocument1.PrinterSettings.PrinterName <> _defPrinter Then
                    _blnPrinterChanged = True
                Else
                    _blnPrinterChanged = False
                End If
                refreshSettings()
            End If
        End If
    End Sub

    Private Sub cbPaperSource_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPaperSource.SelectedIndexChanged
        If _Initializing Then Exit Sub
        If cbPaperSource.SelectedIndex > -1 Then
            If Not frmMain.PrintDocument1.DefaultPageSettings.PaperSource.Equals(frmMain.PrintDocument1.PrinterSettings.PaperSources(cbPaperSource.SelectedIndex)) Then
                frmMain.PrintDocument1.DefaultPageSettings.PaperSource = frmMain.PrintDocument1.PrinterSettings.PaperSources(cbPaperSource.SelectedIndex)
                If Not frmMain.PrintDocument1.DefaultPageSettings.PaperSource.Equals(_defPaperSource) Then
                    _blnPaperSourceChanged = True
                Else
                    _blnPaperSourceChanged = False
                End If
            End If
        End If
    End Sub

    Private Sub cbPrinterResolution_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPrinterResolution.SelectedIndexChanged
        If _Initializing Then Exit Sub
        If cbPrinterResolution.SelectedIndex > -1 Then
            If Not frmMain.PrintDocument1.DefaultPageSettings.PrinterResolution.Equals(frmMain.PrintDocument1.PrinterSettings.PrinterResolutions(cbPrinterResolution.SelectedIndex)) Then
                frmMain.PrintDocument1.DefaultPageSettings.PrinterResolution = frmMain.PrintDocument1.PrinterSettings.PrinterResolutions(cbPrinterResolution.SelectedIndex)
                If Not frmMain.PrintDocument1.DefaultPageSettings.PrinterResolution.Equals(_defRes) Then
                    _blnPrinterResChanged = True
                Else
                    _blnPrinterResChanged = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the text between the first space after the first "[" and the next "]" after that
    ''' space. Otherwise s is returned unchanged. Example: "[x Letter]" gives p1=0, p2=2, p3=9, so
    ''' Substring(3, 6) = "Letter".
    ''' </summary>
    Private Function RemoveHeaders(ByVal s As String) As String
        Dim p1 As Integer = s.IndexOf("["c)
        If p1 >= 0 Then
            Dim p2 As Integer = s.IndexOf(" "c, p1 + 1)
            If p2 > 0 Then
                Dim p3 As Integer = s.IndexOf("]"c, p2 + 1)
                If p3 > 0 Then
                    Return s.Substring(p2 + 1, p3 - p2 - 1)
                End If
            End If
        End If

        Return s
    End Function

    ''' <summary>
    ''' Writes back only the settings whose flags are set, restoring the printer before its page
    ''' settings. Pictures per page, fit to page and printing mode are never written to frmMain by
    ''' this form, so there is nothing to undo for them here.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If _blnPrinterChanged Then
            frmMain.PrintDocument1.PrinterSettings.PrinterName = _defPrinter
        End If

        If _blnPrinterResChanged Then
            frmMain.PrintDocument1.DefaultPageSettings.PrinterResolution = _defRes
        End If

        If _blnPaperSizeChanged Then
            frmMain.PrintDocument1.DefaultPageSettings.PaperSize = _defPaperSize
        End If

        If _blnPaperSourceChanged Then
            frmMain.PrintDocument1.DefaultPageSettings.PaperSource = _defPaperSource
        End If

        If _blnMarginsChanged Then
            frmMain.PrintDocument1.DefaultPageSettings.Margins = _defPageMargins
        End If

        If _blnDuplexChanged Then
            frmMain.PrintDocument1.PrinterSettings.Duplex = _defDuplex
        End If
    End Sub

    Private Sub nudPicsPerPage_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudPicsPerPage.ValueChanged
        If _Initializing Then Exit Sub
        ' Compares against frmMain.picsPerPage instead of a Load snapshot. Editing the count also
        ' switches to print-by-number.
        _blnPicsPerPageChanged = Not (frmMain.picsPerPage = CInt(nudPicsPerPage.Value))
        optPrintNumber.Checked = True
        optPrintSize.Checked = False
    End Sub

    Private Sub chkFitToPage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFitToPage.CheckedChanged
        If _Initializing Then Exit Sub
        ' The flag is true while the checkbox differs from frmMain.blnFitToPage.
        _blnFitToPageChanged = Not (frmMain.blnFitToPage = chkFitToPage.Checked)
    End Sub

    Private Sub btnSetMargins_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetMargins.Click
        ' SetMarginsToHardMargin changes the margins on PrintDocument1. The flag is raised only if
        ' the result differs from the margins saved on Load.
        frmMain.SetMarginsToHardMargin()
        If Not (_defPageMargins.Equals(frmMain.PrintDocument1.DefaultPageSettings.Margins)) Then _blnMarginsChanged = True
    End Sub

    Private Sub btnExtSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExtSettings.Click
        ' The print dialog opens only when ResetPrintPages returns False. AllowSomePages is turned
        ' off so no page range can be chosen. The lists are rebuilt afterwards because the dialog
        ' can change the printer and paper.
        If Not frmMain.ResetPrintPages() Then
            frmMain.PrintDialog1.AllowSomePages = False
            frmMain.PrintDialog1.ShowDialog()
            refreshSettings()
        End If
    End Sub

    Private Sub nudPicHeight_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudPicHeight.ValueChanged
        ' Editing the height or width switches to print-by-size and marks the printing mode as
        ' changed.
        optPrintSize.Checked = True
        optPrintNumber.Checked = False
        _blnPrintingModeChanged = True
    End Sub

    Private Sub nudPicWidth_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudPicWidth.ValueChanged
        optPrintSize.Checked = True
        optPrintNumber.Checked = False
        _blnPrintingModeChanged = True
    End Sub

    Private Sub optPrintSize_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPrintSize.CheckedChanged
        ' True only while the option differs from its state on Load. Example: if it was checked on
        ' Load, unchecking it and checking it again ends with False.
        _blnPrintingModeChanged = Not (_defPrintSize = optPrintSize.Checked)
    End Sub
End Class
