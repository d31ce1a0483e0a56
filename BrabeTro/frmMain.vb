' Main window code that turns a pictures-per-page setting into a print grid and page count, loads
' a folder into the list view while keeping the tree view in step, pushes language settings to
' this and the other open forms, and saves pending picture changes behind a progress bar. The
' print menu calls ResetPrintPages, which calls GetNumPages; that method writes NumPages, _Columns
' and _Rows, and the printer page range is then set from NumPages. LoadListView and SaveChanges
' both work through the shared Listview control and record their progress in the global gStatus
' string. Option Compare Text makes the = comparisons below of paths, language names and menu
' names ignore case.
Option Compare Text
Imports LibBrabeTro
Imports LibBrabeTro.clsCol
Imports System.Windows.Forms
Imports System.Math
Imports System.Drawing.Printing
Imports System.ComponentModel

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

    Friend WithEvents mnuShowPicturesFTPWebDav As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRepeatSort As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddAutoPlayHandler As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemoveAutoPlayHandler As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemoveWIAHandler As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddWIACameraImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemoveCameraHandler As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ScanToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuRotate180 As System.Windows.Forms.ToolStripMenuItem

    Private cutFileList As New System.Collections.Specialized.StringCollection
    Private copyFileList As New System.Collections.Specialized.StringCollection
    Private _dlgYesNoAlways As New dlgYesNoAlways
    Private _blnInitializing As Boolean = True

    Private WithEvents _frmSR As frmSRFiles

    Private WithEvents frmClip As New frmClipBoardMonitor

    ''' <summary>
    ''' The TWAIN session is built with a message hook wrapped around this form, so it exists as
    ''' soon as the form is constructed.
    ''' </summary>
    Private WithEvents Tw As New TWAIN.TwainLib.Twain(New TWAIN.TwainLib.WinFormsWindowMessageHook(Me))

    Private Const ClassName As String = "frmMain"
    Private WithEvents _WIADev As WIA.DeviceManager


#Region "WIA"
    Private ReadOnly Property WIADev() As WIA.DeviceManager
        Get
            Return _WIADev
        End Get
    End Property
#End Region

    Friend Property PrintWidth As Single
        Get
            Return _PrintWidth
        End Get
        Set(ByVal value As Single)
            _PrintWidth = value
        End Set
    End Property
    Friend Property PrintHeight As Single
        Get
            Return _PrintHeight
        End Get
        Set(ByVal value As Single)
            _PrintHeight = value
        End Set
    End Property

    Private Property OpenwithautoMenu() As String
        Get
            Return _OpenWithAutoMenu
        End Get
        Set(ByVal value As String)
            ' Setting a value first unchecks every open-with entry and then checks at most one. An
            ' empty value, or a name with no matching drop-down item, leaves all entries unchecked
            ' and _OpenWithDefaultApp as it was.
            Dim mnu As ToolStripMenuItem
            _OpenWithAutoMenu = value
            SetOpenWithMenuItemsUnchecked()
            If Not String.IsNullOrEmpty(value) Then
                If _OpenWithAutoMenu = mnuDefaultApp.Name Then
                    mnuDefaultApp.Checked = True
                    ' The default-application entry is matched by its control Name and stores the
                    ' marker "Default" rather than a menu Tag.
                    _OpenWithDefaultApp = "Default"
                Else
                    ' Looks the entry up by key, meaning the item's Name; the chosen item's Tag
                    ' becomes the application to open with.
                    mnu = mnuOpenWith.DropDownItems(value)
                    If Not mnu Is Nothing Then
                        mnu.Checked = True
                        _OpenWithDefaultApp = mnu.Tag
                    End If
                End If
            End If
        End Set
    End Property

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

    Friend Property LastMouseEvent() As MouseEventArgs
        Get
            Return _lastMouseEvent
        End Get
        Set(ByVal Value As MouseEventArgs)
            _lastMouseEvent = Value
        End Set
    End Property

    Friend Property picsPerPage() As Integer
        Get
            Return _picsPerPage
        End Get
        Set(ByVal Value As Integer)
            _picsPerPage = Value
        End Set
    End Property
    Friend Property blnFitToPage() As Boolean
        Get
            Return _blnFitToPage
        End Get
        Set(ByVal Value As Boolean)
            _blnFitToPage = Value
        End Set
    End Property
    Friend Property blnDontUpdate() As Boolean
        Get
            Return _blnDontUpdate
        End Get
        Set(ByVal Value As Boolean)
            _blnDontUpdate = Value
        End Set
    End Property

    Public ReadOnly Property Initialized() As Boolean
        Get
            Return _Initialized
        End Get
    End Property

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Friend Sub PrintToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrintToolStripMenuItem.Click
        ' ResetPrintPages returns True when nothing is chosen for printing, so the dialog opens
        ' only when at least one page can be printed.
        If blnPrintingEnabled Then
            If Not ResetPrintPages() Then
                PrintDialog1.AllowSomePages = True
                If PrintDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    Try
                        ' Mono's print dialog wraps the document's print controller (the open preview's own, when called from
                        ' there) in a status dialog controller, which draws into the preview and which Mono's next preview keeps.
                        PrintDocument1.PrintController = New Printing.StandardPrintController
                        PrintDocument1.Print()
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            Else
                MsgBox(GetLang("NoPicsSelected", "Es wurden keine Bilder zum Drucken ausgewählt!", "general"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the no-pictures flag from GetNumPages, so True means there is nothing to print. The
    ''' page range is touched only when pictures exist.
    ''' </summary>
    Friend Function ResetPrintPages() As Boolean
        Dim blnNoPicsSelected As Boolean
        GetNumPages(blnNoPicsSelected)
        If Not blnNoPicsSelected Then
            ' The range runs from 1 to NumPages; when NumPages is 0 the minimum is 0 too, so the
            ' minimum never exceeds the maximum.
            PrintDocument1.PrinterSettings.MinimumPage = IIf(NumPages = 0, NumPages, 1)
            PrintDocument1.PrinterSettings.MaximumPage = NumPages
            PrintDocument1.PrinterSettings.FromPage = PrintDocument1.PrinterSettings.MinimumPage
            PrintDocument1.PrinterSettings.ToPage = PrintDocument1.PrinterSettings.MaximumPage
        End If
        Return blnNoPicsSelected
    End Function

    'Errechnet die Anzahl der Seiten
    Friend Function GetNumPages(ByRef blnNoPicsSelected As Boolean) As Integer
        Dim intColumns As Integer, dblDivision As Double
        Dim intRows As Integer
        Dim dblDivisionWidth, dblDivisionHeight As Double
        ' Chooses a columns-by-rows grid: 2, 6, 8, 32 and 128 get fixed non-square grids, -1 fits
        ' as many pictures as the print size allows, and any other count gets a square grid.
        Select Case _picsPerPage
            Case 2
                intColumns = 1
                intRows = 2
            Case 6
                intColumns = 2
                intRows = 3
            Case 8
                intColumns = 2
                intRows = 4
            Case 32
                intColumns = 4
                intRows = 8
            Case 128
                intColumns = 8
                intRows = 16
            Case -1 'Fit to Page
                ' In a metric region the stored width is divided by 10 and converted from tenths
                ' of a millimetre to thousandths of an inch; elsewhere it is used unchanged.
                dblDivisionWidth = IIf(System.Globalization.RegionInfo.CurrentRegion.IsMetric, Printing.PrinterUnitConvert.Convert(_PrintWidth / 10, Printing.PrinterUnit.TenthsOfAMillimeter, Printing.PrinterUnit.ThousandthsOfAnInch), _PrintWidth)
                ' Printable width is paper width minus the left and right margins, divided by 100
                ' and then by the picture width; Int drops any partial column.
                dblDivision = (PrintDocument1.DefaultPageSettings.PaperSize.Width - PrintDocument1.DefaultPageSettings.Margins.Left - PrintDocument1.DefaultPageSettings.Margins.Right) / 100 / dblDivisionWidth
                intColumns = (Int(dblDivision))

                dblDivisionHeight = IIf(System.Globalization.RegionInfo.CurrentRegion.IsMetric, Printing.PrinterUnitConvert.Convert(_PrintHeight / 10, Printing.PrinterUnit.TenthsOfAMillimeter, Printing.PrinterUnit.ThousandthsOfAnInch), _PrintHeight)
                ' Rows follow the same steps, using paper height minus the top and bottom margins
                ' and the picture height.
                dblDivision = (PrintDocument1.DefaultPageSettings.PaperSize.Height - PrintDocument1.DefaultPageSettings.Margins.Bottom - PrintDocument1.DefaultPageSettings.Margins.Top) / 100 / dblDivisionHeight
                intRows = (Int(dblDivision))

            Case Else
                dblDivision = Sqrt(_picsPerPage)
                ' A non-whole root is rounded up. Example: 5 per page gives Sqrt 2.236, so 3
                ' columns and 3 rows; 4 per page gives exactly 2 by 2. A value of 0 gives a 0 grid
                ' and takes the zero-page branch below.
                intColumns = IIf(dblDivision - Microsoft.VisualBasic.Int(dblDivision) > 0, Int(dblDivision + 1), dblDivision)
                intRows = intColumns
        End Select
        ' A grid with no rows or no columns, such as a fit-to-page picture larger than the page,
        ' gives 0 pages and a 0 grid.
        If intRows > 0 AndAlso intColumns > 0 Then
            If Not Listview.VirtualMode Then
                ' Outside virtual mode the count comes from GetPrintsColChecked; in virtual mode
                ' it comes from GetPrintsColSelected.
                dblDivision = GetPrintsColChecked() / (intRows * intColumns)
                If dblDivision = 0 Then
                    blnNoPicsSelected = True
                Else
                    ' Pages are rounded up. Example: 7 pictures on a 2 by 2 grid gives 1.75, so 2
                    ' pages; 8 pictures gives exactly 2.
                    NumPages = IIf(Int(dblDivision) = dblDivision, Int(dblDivision), Int(dblDivision + 1))
                End If
            Else
                dblDivision = GetPrintsColSelected() / (intRows * intColumns)
                If dblDivision = 0 Then
                    blnNoPicsSelected = True
                Else
                    NumPages = IIf(Int(dblDivision) = dblDivision, Int(dblDivision), Int(dblDivision + 1))
                End If
            End If
            _Columns = intColumns
            _Rows = intRows
        Else
            NumPages = 0
            _Columns = 0
            _Rows = 0
        End If


        Return NumPages
    End Function

    Friend Sub LoadListView(ByVal path As String)
        ' Static, so it keeps the last path that loaded successfully across calls; an empty path
        ' argument falls back to it.
        Static lastLoadedPath As String

        gStatus = "frmMain.LoadListView Start"
        ' A load is skipped while drawing is in progress or the list view is already loading.
        If clsGrafics.IsDrawing > 0 OrElse Listview.isLoading Then Exit Sub
        If Not _frmViewer Is Nothing AndAlso FormLoaded(_frmViewer.Name) Then
            If _frmViewer.Visible Then
                _frmViewer.Close()
            End If
        End If

        Try
            Dim tempPath = path
            ' Requesting the folder the list view already shows does nothing, which also keeps the
            ' viewer-closing step above as the only effect.
            If Not String.IsNullOrEmpty(Listview.path) AndAlso path = Listview.path Then Exit Sub
            If String.IsNullOrEmpty(path) Then path = lastLoadedPath
            If String.IsNullOrEmpty(path) OrElse Not DirectoryExists(path) Then
                Exit Sub
            End If
            gStatus = "frmMain.LoadListView Loading path: " & path


            ' Focus moves to the tree view before loading, as the original note says, because list
            ' view tooltips would otherwise keep it.
            clsTV.Select() 'Has Focus when Tooltips in Listview were shown
            Me.Text = path
            gBLNEsc = False
            _blnESC = False
            ' Clears both escape flags and the list view's cancel flag, so a cancel from an
            ' earlier load does not stop this one.
            Listview.Cancel = _blnESC
            gStatus = "frmMain.LoadListView SearchPathInTreeview"
            Dim foundNode As System.Windows.Forms.TreeNode
            ' Searches the whole tree for a node whose key equals the path. The node is only
            ' reselected if it is not already the selection.
            Dim foundNodeCollection() As TreeNode = clsTV.Nodes.Find(path, True)
            If Not (foundNodeCollection Is Nothing OrElse foundNodeCollection.GetUpperBound(0) = -1) Then
                foundNode = Nothing
                foundNode = foundNodeCollection(0)
                'Wenn der Pfad schon in der Treeview ist, so muss man die Listview nicht neu laden -> Reload
                Try
                    ' _blnDontLoadLV is held True while the tree selection or tree contents change
                    ' and is cleared in Finally, so it is reset even when selecting or loading
                    ' throws; the list view is then loaded once, explicitly, below.
                    _blnDontLoadLV = True
                    If Not foundNode Is Nothing AndAlso clsTV.SelectedNode IsNot foundNode Then
                        gStatus = "frmMain.LoadListView Set selectedNode"
                        clsTV.SelectedNode = foundNode
                        clsTV.SelectedNode.EnsureVisible()
                    End If
                Finally
                    _blnDontLoadLV = False
                End Try
            Else
                gStatus = "frmMain.LoadListView LoadTree"
                Try
                    _blnDontLoadLV = True
                    ' When the path is not in the tree yet, the tree is loaded for that path
                    ' instead of a node being selected.
                    clsTV.LoadTree(path)
                Finally
                    _blnDontLoadLV = False
                End Try
            End If
            gStatus = "frmMain.LoadListView Listview.LoadListview"
            ' The current states of the virtual-mode and show-subfolders menu items decide how the
            ' folder is listed.
            Listview.LoadListView(path, mnuVirtual.Checked, mnuShowSubfolders.Checked)
            _curPath = path
            clsTV.InitialDir = path
            ' The current path, the tree's initial folder and the static fallback are updated only
            ' after the list view load returns without an exception.
            lastLoadedPath = path

        Catch ex As Exception
            HandleError(ex, "frmMain.LoadListView")
        End Try
        gStatus = "frmMain.LoadListView Finished"
    End Sub

    Friend Sub ResetLangMenu()
        mnuLangDeutsch.Checked = False
        mnuLangEnglish.Checked = False
    End Sub
    Friend Sub SetMarginsToHardMargin()

        'Sets Margins into the values of Hard Margins
        Dim pgStngs As Printing.PageSettings
        pgStngs = PrintDocument1.DefaultPageSettings
        ' Margins takes left, right, top and bottom, so HardMarginX is used for both sides and
        ' HardMarginY for top and bottom, each rounded by CInt. The result goes to the page setup
        ' dialog's settings, not to the document defaults.
        Dim wMargins As New System.Drawing.Printing.Margins(CInt(pgStngs.HardMarginX), CInt(pgStngs.HardMarginX), CInt(pgStngs.HardMarginY), CInt(pgStngs.HardMarginY))
        pgStngs = Nothing
        PageSetupDialog1.PageSettings.Margins = wMargins
    End Sub

    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        Try
            ' An empty argument keeps the current language and only re-applies its texts.
            If Language <> "" Then
                ClsGlobal.Language(True) = Language
            End If
            ClsGlobal.InitLang(CType(Me, Control), 0, "")

            'Setting the Help-File
            Help.HelpNamespace = "BrabeTro" & IIf(ClsGlobal.Language(True) = "Deutsch", ".", ClsGlobal.Language(True) & ".") & "chm"
            'Set the Lang-Menu-Strip
            If cmnuB.Items.Count > 0 Then
                InitCmnu(cmnuB, Me.ClassName)
            Else
                InitCmnu(EditToolStripMenuItem.DropDownItems, Me.ClassName)
            End If
            _frmViewer.Initlang("")
            frmLanguage.Initlang("")
            frmInfo.Initlang("")
            frmImport.Initlang("")
            frmQuery.Initlang("")

            'The cmnuCopyMove should work independently from the above Language-Settings
            InitCmnu(Me.cmnuCopyMove, Me.Name)

            InitCmnu(Me.clsTV.CMnuPPFTPFolder, Me.clsTV.Name)
            For Each frm As IFrmLang In My.Application.OpenForms
                ' Skips this form and the forms already handled explicitly above, plus frmImgProp,
                ' so no form in that list is initialized twice by this loop.
                If Not frm Is Me AndAlso Not frm Is _frmViewer AndAlso Not frm Is frmImgProp AndAlso Not frm Is frmLanguage AndAlso Not frm Is frmInfo AndAlso Not frm Is frmQuery AndAlso Not frm Is frmImport Then
                    frm.Initlang("")
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Public Sub SaveChanges(Optional ByVal blnPrompt As Boolean = False, _
                           Optional ByVal blnOverwrite As Boolean = False, _
                           Optional ByVal Index As Integer = -1, _
                           Optional ByVal path As String = "", _
                           Optional ByVal blnShowItemInViewer As Boolean = False, _
                           Optional ByVal blnOnlyData As Boolean = False)
        gStatus = "frmMain.SaveChanges Start"
        ' In data-only mode just the unsaved data items are counted; otherwise all unsaved images
        ' are counted.
        Dim unsavedImages As Integer = If(blnOnlyData, Listview.UnsavedDataImages, Listview.UnsavedImages)
        If unsavedImages > 0 Then
            Using dlgsav As New dlgSave
                gStatus = "frmMain.SaveChanges NumUnsaved " & unsavedImages & " Show dlgSav"
                Dim enuRes As dlgSave.enumSave
                ' A single unsaved image outside data-only mode is saved without asking; more than
                ' one, or data-only mode, shows the save dialog.
                If unsavedImages > 1 OrElse blnOnlyData Then
                    enuRes = dlgsav.Alert(String.Format(GetLang("Save n pictures", "{0} Bilder speichern?", Me), unsavedImages), blnPrompt, blnOverwrite, blnShowItemInViewer)
                Else
                    enuRes = dlgSave.enumSave.Save
                End If
                ' In data-only mode the loop runs even when the dialog is not answered with Save.
                ' Those items are then taken off colUnsavedItems instead of being saved, which
                ' discards their pending state.
                If enuRes = dlgSave.enumSave.Save OrElse blnOnlyData Then
                    ' The bar's maximum equals the unsaved count and it advances once per saved
                    ' item. Example: 3 unsaved images confirmed with Save move it from 0 to 3.
                    gStatusProgressbar.Maximum = unsavedImages
                    gStatusProgressbar.Value = 0
                    gStatusProgressbar.Visible = True
                    If Not Listview.VirtualMode Then
                        For Each lvi As ListViewItem In Listview.Items
                            ' Only items that hold an image are handled, and in data-only mode
                            ' only DataLVItem entries.
                            If Not CType(lvi.Tag, LVItemProps).Img Is Nothing AndAlso (Not blnOnlyData OrElse TypeOf lvi Is clsPPData.clsPictureDataListview.DataLVItem) Then
                                If enuRes = dlgSave.enumSave.Save Then
                                    'Display the Save-icon in the Loadbar
                                    If blnShowItemInViewer Then
                                        _frmViewer.GetImage(lvi.Name, lvi, Nothing)
                                    End If
                                    SetStatusLabel(GetLang("Saving", "Speichere ", Me) & lvi.Name)
                                    gStatusProgressbar.Value += 1
                                    ' Lets the form repaint the status label and progress bar
                                    ' between saves.
                                    DoEvents(0)
                                    gStatus = "frmMain.SaveChanges Save LVItem " & lvi.Name
                                    Listview.SaveLVItem(lvi, blnPrompt, blnOverwrite, Index, path, blnOnlyData)
                                ElseIf Listview.colUnsavedItems.Contains(lvi.Name) Then
                                    Listview.colUnsavedItems.Remove(lvi.Name)
                                End If
                            End If
                        Next
                    Else
                        ' In virtual mode the items are taken from the list view's cache rather
                        ' than its Items collection; the per-item steps are the same as above.
                        For Each lvi As ListViewItem In Listview.myCache
                            If Not CType(lvi.Tag, LVItemProps).Img Is Nothing AndAlso (Not blnOnlyData OrElse TypeOf lvi Is clsPPData.clsPictureDataListview.DataLVItem) Then
                                If enuRes = dlgSave.enumSave.Save Then
                                    'Display the Save-icon in the Loadbar
                                    If blnShowItemInViewer Then
                                        _frmViewer.GetImage(lvi.Name, lvi, Nothing)
                                    End If
                                    SetStatusLabel(GetLang("Saving", "Speichere ", Me) & lvi.Name)
                                    gStatusProgressbar.Value += 1
                                    DoEvents(0)
                                    gStatus = "frmMain.SaveChanges Save LVItem " & lvi.Name
                                    Listview.SaveLVItem(lvi, blnPrompt, blnOverwrite, Index, path, blnOnlyData)
                                ElseIf Listview.colUnsavedItems.Contains(lvi.Name) Then
                                    Listview.colUnsavedItems.Remove(lvi.Name)
                                End If
                            End If
                        Next
                    End If
                End If
            End Using
            ' Runs whenever there were unsaved images, whatever the dialog answer, so the bar is
            ' hidden again and the list view's scroll-finished handling is re-run afterwards.
            gStatusProgressbar.Visible = False
            Listview.OnScrollFinished(False)
        End If
    End Sub


End Class
