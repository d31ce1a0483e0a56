' Handles the print layout, folder loading, the "Open with" menu state, page margins and language
' setup for the main form. A print request runs PrintToolStripMenuItem_Click, then
' ResetPrintPages, then GetNumPages. GetNumPages leaves NumPages, _Columns and _Rows set for later
' page rendering. LoadListView keeps the tree view and list view on the same folder, and it
' remembers the last folder it loaded so a later call with an empty path reloads that folder.
' Option Compare Text makes string comparisons here case-insensitive, such as the path check in
' LoadListView and the "Deutsch" test in Initlang.
Option Compare Text

Imports System.IO
Imports System.Globalization
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports clsPPData

Imports LibBrabeTro.clsErrorHandling


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Implements IFrmLang

    Friend Property picsPerPage As Integer
    Friend Property PrintWidth As Single
    Friend Property PrintHeight As Single
    Friend Property blnFitToPage As Boolean
    Friend Property blnDontUpdate As Boolean

    ''' <summary>
    ''' The setter stores the item name, unchecks every Open-with entry, and then checks only the
    ''' matching one. An empty or null value leaves all entries unchecked. A name that matches no
    ''' drop-down item also checks nothing and keeps the previous _OpenWithDefaultApp.
    ''' </summary>
    Private Property OpenwithautoMenu() As String
        Get
            Return _OpenWithAutoMenu
        End Get
        Set(ByVal value As String)
            Dim sender As ToolStripMenuItem

            _OpenWithAutoMenu = value

            SetOpenWithMenuItemsUnchecked()

            If Not String.IsNullOrEmpty(value) Then
                If _OpenWithAutoMenu = mnuDefaultApp.Name Then
                    mnuDefaultApp.Checked = True
                    _OpenWithDefaultApp = "Default"
                Else
                    ' Indexing DropDownItems by a string looks the item up by its Name and returns
                    ' Nothing when there is no match.
                    sender = mnuOpenWith.DropDownItems(value)
                    If sender IsNot Nothing Then
                        sender.Checked = True
                        _OpenWithDefaultApp = sender.Tag
                    End If
                End If
            End If
        End Set
    End Property

    Private Const ClassName As String = "frmMain"
    Private WithEvents WIADev As WIA.DeviceManager

    Public ReadOnly Property RawExt() As String
        Get
            Return _RawExt
        End Get
    End Property

    Public ReadOnly Property blnCut() As Boolean
        Get
            Return _blnCut
        End Get
    End Property


    Public ReadOnly Property Initialized() As Boolean
        Get
            Return _Initialized
        End Get

    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' ResetPrintPages returns True when no pictures are selected, so the dialog only opens when
    ''' there is something to print. Print exceptions are shown in a message box instead of being
    ''' passed on.
    ''' </summary>
    Friend Sub PrintToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If blnPrintingEnabled Then
            If Not ResetPrintPages() Then
                PrintDialog1.AllowSomePages = True
                If PrintDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Try
                        PrintDocument1.Print()
                    Catch ex As System.Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            Else
                MsgBox(GetLang("NoPicsSelected", "Es wurden keine Bilder zum Drucken ausgewählt!", "general"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the no-pictures flag from GetNumPages. When pictures exist, it resets the printable
    ''' and chosen range to 1..NumPages so that AllowSomePages offers the current count.
    ''' </summary>
    Friend Function ResetPrintPages() As Boolean
        Dim blnrv As Boolean

        GetNumPages(blnrv)
        If Not blnrv Then
            ' When NumPages is 0, the minimum also becomes 0, so the range stays 0..0 rather than
            ' 1..0.
            PrintDocument1.PrinterSettings.MinimumPage = If(NumPages = 0, NumPages, 1)
            PrintDocument1.PrinterSettings.MaximumPage = NumPages
            PrintDocument1.PrinterSettings.FromPage = PrintDocument1.PrinterSettings.MinimumPage
            PrintDocument1.PrinterSettings.ToPage = PrintDocument1.PrinterSettings.MaximumPage
        End If
        Return blnrv
    End Function

    ''' <summary>
    ''' Maps _picsPerPage to a grid of columns and rows, then counts pages. The blnNoPicsSelected
    ''' flag is only ever set to True, so callers must pass in False.
    ''' </summary>
    Friend Function GetNumPages(ByRef blnNoPicsSelected As Boolean) As Integer
        Dim intx As Integer
        Dim y, Num As Double
        Dim inty As Integer
        Dim ppw, pph As Double
        Dim dh, dw As Double

        Select Case _picsPerPage
            Case 2
                intx = 1
                inty = 2
            Case 6
                intx = 2
                inty = 3
            Case 8
                intx = 2
                inty = 4
            Case 32
                intx = 4
                inty = 8
            Case 128
                intx = 8
                inty = 16
            Case -1

                ' In metric regions, the stored width is divided by 10 and converted from
                ' tenths-of-a-millimetre units to thousandths-of-an-inch units. Elsewhere it is
                ' used unchanged.
                If RegionInfo.CurrentRegion.IsMetric Then
                    ppw = Printing.PrinterUnitConvert.Convert(_PrintWidth / 10, Printing.PrinterUnit.TenthsOfAMillimeter, Printing.PrinterUnit.ThousandthsOfAnInch)
                Else
                    ppw = _PrintWidth
                End If

                ' Paper size and margins are in hundredths of an inch, so this gives the printable
                ' width in inches. For example, (850 - 100 - 100) / 100 = 6.5, and with ppw = 2,
                ' Int(3.25) gives 3 columns.
                dw = ((PrintDocument1.DefaultPageSettings.PaperSize.Width - PrintDocument1.DefaultPageSettings.Margins.Left - PrintDocument1.DefaultPageSettings.Margins.Right) / 100)
                y = dw / ppw
                intx = Int(y)

                If RegionInfo.CurrentRegion.IsMetric Then
                    pph = Printing.PrinterUnitConvert.Convert(_PrintHeight / 10, Printing.PrinterUnit.TenthsOfAMillimeter, Printing.PrinterUnit.ThousandthsOfAnInch)
                Else
                    pph = _PrintHeight
                End If

                dh = ((PrintDocument1.DefaultPageSettings.PaperSize.Height - PrintDocument1.DefaultPageSettings.Margins.Bottom - PrintDocument1.DefaultPageSettings.Margins.Top) / 100)
                y = dh / pph
                inty = Int(y)

            ' Uses a square grid whose side is the square root of _picsPerPage, rounded up. For
            ' example, 9 gives 3x3, while 10 gives sqrt 3.16, so 4x4 with 16 slots.
            Case Else
                y = Math.Sqrt(_picsPerPage)
                If y - Int(y) > 0 Then
                    intx = Int(y + 1)
                Else
                    intx = y
                End If
                inty = intx
        End Select

        ' A zero grid, for example when _picsPerPage is 0 or a picture is larger than the page in
        ' -1 mode, gives 0 pages without setting the no-pictures flag.
        If inty > 0 AndAlso intx > 0 Then
            If listview.VirtualMode = False Then

                ' The page count is the ceiling of the pictures divided by the grid size. For
                ' example, 10 checked pictures on a 2x3 grid give 1.67, so 2 pages, while 12 give
                ' exactly 2. With zero pictures, NumPages keeps its old value.
                Num = GetPrintsColChecked() / (inty * intx)
                If num = 0 Then
                    blnNoPicsSelected = True
                Else
                    If Int(num) = num Then
                        NumPages = Int(num)
                    Else
                        NumPages = Int(num + 1)
                    End If
                End If
            Else
                ' A virtual-mode list counts selected items instead of checked ones.
                Num = GetPrintsColSelected() / (inty * intx)
                If num = 0 Then
                    blnNoPicsSelected = True
                Else
                    If Int(num) = num Then
                        NumPages = Int(num)
                    Else
                        NumPages = Int(num + 1)
                    End If
                End If
            End If
            _Columns = intx
            _Rows = inty
        Else
            NumPages = 0
            _Columns = 0
            _Rows = 0
        End If

        Return NumPages
    End Function


    ''' <summary>
    ''' Returns early while drawing, while the list view is loading, or when the path already
    ''' matches the list view's path. Any open viewer is closed before loading.
    ''' </summary>
    Friend Sub LoadListView(ByVal path As String)
        Static _origpath As String
        Dim selNode As TreeNode
        Dim startpath As String
        gStatus = "frmMain.LoadListView Start"

        If clsGrafics.IsDrawing > 0 Then Exit Sub
        If listview.isloading Then Exit Sub

        If _frmViewer IsNot Nothing Then
            If FormLoaded(_frmViewer.Name) AndAlso _frmViewer.Visible Then _frmViewer.Close()
        End If

        Try

            Dim nodes() As TreeNode
            startpath = path
            If Not String.IsNullOrEmpty(Me.listview.path) AndAlso path = Me.listview.path Then
                Exit Sub
            End If

            If String.IsNullOrEmpty(path) Then
                path = _origpath
            End If

            If String.IsNullOrEmpty(path) OrElse DirectoryExists(path) = False Then
                Exit Sub
            End If
            gStatus = "frmMain.LoadListView Loading path: " & path
            Me.clsTV.Select()
            Me.Text = path
            ' The escape flags are cleared and passed to the list view so that an earlier cancel
            ' does not stop this load.
            gBLNEsc = False
            _blnESC = False
            Me.listview.Cancel = _blnESC
            gStatus = "frmMain.LoadListView SearchPathInTreeview"
            ' With searchAllChildren set to True, Find matches nodes whose Name equals the path,
            ' and the first match is used. When there is no match, the tree is built for the path
            ' instead.
            nodes = clsTV.Nodes.Find(path, True)

            If nodes IsNot Nothing AndAlso nodes.GetUpperBound(0) <> -1 Then
                selNode = Nothing
                selNode = nodes(0)
                Try
                    ' _blnDontLoadLV stays raised while the selection changes or the tree loads,
                    ' so tree events do not start a nested load. Finally clears it even if an
                    ' exception is thrown.
                    _blnDontLoadLV = True
                    If selNode IsNot Nothing AndAlso clsTV.SelectedNode IsNot selNode Then
                        gStatus = "frmMain.LoadListView Set selectedNode"
                        clsTV.SelectedNode = selNode
                        clsTV.SelectedNode.EnsureVisible()
                    End If
                Finally
                    _blnDontLoadLV = False
                End Try
            Else
                gStatus = "frmMain.LoadListView LoadTree"
                Try
                    _blnDontLoadLV = True
                    Me.clsTV.LoadTree(path)
                Finally
                    _blnDontLoadLV = False
                End Try

            End If
            gStatus = "frmMain.LoadListView Listview.LoadListview"
            ' This passes path, which may have been replaced by the stored folder when the
            ' caller's argument was empty.
            listview.LoadListView(path, mnuVirtual.Checked, mnuShowSubfolders.Checked)

            ' The current path, the tree's start folder and the remembered path are updated only
            ' after a load that does not throw. Errors go to HandleError.
            _curPath = path

            clsTV.InitialDir = path
            _origpath = path
        Catch ex As System.Exception
            HandleError(ex, "frmMain.LoadListView")
        End Try
        gStatus = "frmMain.LoadListView Finished"
    End Sub


    Friend Property LastMouseEvent() As System.Windows.Forms.MouseEventArgs
        Get
            Return _lastMouseEvent
        End Get
        Set(ByVal value As System.Windows.Forms.MouseEventArgs)
            _lastMouseEvent = value
        End Set
    End Property

    Friend Sub ResetLangMenu()
        mnuLangDeutsch.Checked = False
        mnuLangEnglish.Checked = False
    End Sub

    ''' <summary>
    ''' Sets the left and right margins to HardMarginX and the top and bottom margins to
    ''' HardMarginY. These go to the page setup dialog's settings, not to PrintDocument1's defaults.
    ''' </summary>
    Friend Sub SetMarginsToHardMargin()
        Dim pgSet As System.Drawing.Printing.PageSettings
        Dim Margins As System.Drawing.Printing.Margins

        pgSet = PrintDocument1.DefaultPageSettings
        Margins = New Printing.Margins(pgSet.HardMarginX, pgSet.HardMarginX, pgSet.HardMarginY, pgSet.HardMarginY)
        pgSet = Nothing
        PageSetupDialog1.PageSettings.Margins = Margins
    End Sub


#Region " IFrmLang "

    ''' <summary>
    ''' Stores an optional new language globally first, so that every later step reads it. It then
    ''' sets up this form's texts, the help file, the context menus, the named child forms and the
    ''' remaining open forms. If any step throws, the steps after it are skipped and the message is
    ''' shown.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        Dim ctl As IFrmLang

        Try
            If Not Language = "" Then
                LibBrabeTro.ClsGlobal.Language(True) = Language
            End If
            LibBrabeTro.ClsGlobal.InitLang(Me, 0, "")

            ' German uses BrabeTro.chm, and any other language inserts its name, for example
            ' BrabeTroEnglish.chm.
            Me.Help.HelpNamespace = "BrabeTro" & If(LibBrabeTro.ClsGlobal.Language(True) = "Deutsch", ".", LibBrabeTro.ClsGlobal.Language(True) & ".") & "chm"
            If cmnuB.Items.Count > 0 Then
                LibBrabeTro.ClsGlobal.InitCmnu(Me.cmnuB, ClassName)
            Else
                'init EditToolStripMenuItem only if cmnu is not associated with listview
                LibBrabeTro.ClsGlobal.InitCmnu(Me.EditToolStripMenuItem.DropDownItems, ClassName)
            End If
            _frmViewer.Initlang("")
            frmLanguage.Initlang("")
            frmInfo.Initlang("")
            frmImport.Initlang("")
            frmQuery.Initlang("")
            LibBrabeTro.ClsGlobal.InitCmnu(Me.cmnuCopyMove, Me.Name)
            ' Skips this form and the forms handled above, so each of those is set up only once.
            For Each ctl In My.Application.OpenForms
                If ctl IsNot Me AndAlso ctl IsNot _frmViewer AndAlso
                ctl IsNot frmImgProp AndAlso ctl IsNot frmLanguage AndAlso ctl IsNot frmInfo AndAlso
                ctl IsNot frmQuery AndAlso ctl IsNot frmImport Then
                    ctl.Initlang("")
                End If
            Next
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try

    End Sub

#End Region


End Class
