' Sets up the printer page, works out the shape of one print cell, rotates the selected list
' images and reverts the newest undo entry. GetPrintRelation relies on GetNumPages filling
' _Columns and _Rows, and on _picsPerPage, before it divides the printable area. Both rotate
' handlers create one shared parent undo entry when several items are selected and pass it to
' RotateFlipImage for each item. That parent joins the undo collection only if it ends up with
' subitems. SubUndo takes entries off that collection newest first and hands each one to the FTP
' or the local undo routine.
Option Explicit On

Imports LibBrabeTro.ClsDB_SQLite
Imports LibBrabeTro.ClsIniFile
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.ClsGlobal
Imports clsPPData.clsPictureData
Imports Microsoft.VisualBasic
Imports LibBrabeTro
Imports PictureListView

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

    ''' <summary>
    ''' Zero makes GetPrintRelation return Nothing, and a negative value makes it use _PrintWidth
    ''' and _PrintHeight instead of the grid.
    ''' </summary>
    Private _picsPerPage As Integer
    Private _PrintHeight As Single
    Private _PrintWidth As Single
    ''' <summary>
    ''' Grid size read by GetPrintRelation just after its call to GetNumPages.
    ''' </summary>
    Private _Columns As Integer
    Private _Rows As Integer
    ''' <summary>
    ''' Once the dialog is confirmed with changed margins this becomes True, and no later OK turns
    ''' it back to False.
    ''' </summary>
    Private _blnMarginSet As Boolean
    Private _frmViewer As frmViewer
    ''' <summary>
    ''' While True, the undo menu only shows a warning and reverts nothing.
    ''' </summary>
    Private _blnIsRenaming As Boolean

    ''' <summary>
    ''' Setzt die Randeinstellungen und Papiergroesse fuer den Drucker
    ''' </summary>
    Friend Sub mnuPageSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPageSetup.Click
        If blnPrintingEnabled Then PageSetup()
    End Sub


    Friend Function PageSetup() As DialogResult
        Dim Converter As Printing.MarginsConverter = New Printing.MarginsConverter
        'ini.
        PageSetupDialog1.AllowOrientation = False
        PageSetupDialog1.AllowPaper = True
        PageSetupDialog1.AllowPrinter = True
        PageSetupDialog1.AllowMargins = True
        Dim Old As Drawing.Printing.Margins = PageSetupDialog1.PageSettings.Margins

        Dim ResultPageSetup As DialogResult = PageSetupDialog1.ShowDialog
        If ResultPageSetup = Windows.Forms.DialogResult.OK Then
            ' The = operator on Margins compares the four edge values; cancelling the dialog
            ' leaves the flag unchanged.
            If _blnMarginSet = False AndAlso Old = PageSetupDialog1.PageSettings.Margins Then
                _blnMarginSet = False
            Else
                _blnMarginSet = True
            End If
        End If
        Return ResultPageSetup
    End Function
    ''' <summary>
    ''' Returns the long side of one grid cell divided by its short side, so the result is at least
    ''' 1. For example, an 800 x 1100 printable area with 2 columns and 3 rows gives cells of 400 x
    ''' 367, and the result is 400 / 367, about 1.09.
    ''' </summary>
    Friend Function GetPrintRelation() As Double

        If Listview.VirtualMode = True Then
            ' In either list mode, zero pictures per page returns Nothing, which comes back as 0
            ' for a Double.
            If _picsPerPage = 0 Then Return Nothing
        Else
            If _picsPerPage = 0 Then Return Nothing
        End If


        Dim cellWidth As Single
        Dim cellHeight As Single

        ' Must run before _Columns and _Rows are copied below.
        GetNumPages(False)
        Dim columns As Integer = _Columns
        Dim rows As Integer = _Rows
        'Papierseite
        If _picsPerPage > 0 Then
            ' CInt rounds each cell size to a whole number, so 1100 / 3 = 366.67 becomes 367.
            cellWidth = CInt(PageSetupDialog1.PageSettings.PrintableArea.Width / columns)
            cellHeight = CInt(PageSetupDialog1.PageSettings.PrintableArea.Height / rows)

        Else
            cellHeight = _PrintHeight
            cellWidth = _PrintWidth
        End If

        If cellWidth > cellHeight Then
            Return cellWidth / cellHeight
        Else
            Return cellHeight / cellWidth
        End If
    End Function

    ''' <summary>
    ''' Rotate270FlipNone turns each selected image a quarter turn counterclockwise.
    ''' </summary>
    Friend Sub mnuRotateLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotateLeft.Click
        gStatus = "frmMain.mnuRotateLeft_Click STart"
        Dim tmpitem As ListViewItem
        Dim tmpUndo1 As clsUndo
        ' A parent undo entry exists only when more than one item is selected; with a single item
        ' RotateFlipImage receives Nothing.
        If (Listview.VirtualMode = True AndAlso Listview.ColSelected.Count > 1) OrElse _
          (Listview.VirtualMode = False AndAlso Listview.SelectedItems.Count > 1) Then
            tmpUndo1 = AddToUndo("", "", GetLang("Rotate", "Drehen", "general"), clsUndo.EnumActionType.RotateLeft, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "") 'don't add to Undo Collection yet. Is done in Next Sub.
        Else
            tmpUndo1 = Nothing
        End If
        Dim ctr As Integer
        Dim ctrcols As Integer
        If Listview.VirtualMode = True Then
            ' In virtual mode ColSelected is walked, and only items still flagged Selected are
            ' rotated and counted toward the progress bar.
            For Each tmpitem In Listview.ColSelected
                If tmpitem.Selected Then
                    RotateFlipImage(tmpitem, RotateFlipType.Rotate270FlipNone, -1L, tmpUndo1)
                    gStatusProgressbar.Visible = True
                    gStatusProgressbar.Maximum = Listview.ColSelected.Count
                    ctrcols += 1
                    gStatusProgressbar.Value = ctrcols
                End If
            Next
        Else
            For Each tmpitem In Listview.SelectedItems
                gStatus = "frmMain.mnuRotateLeft_Click Rotate Item " & tmpitem.Index & " of " & Listview.SelectedItems.Count
                SetStatusLabel(GetLang("Rotate", "Drehe", Me) & " " & tmpitem.Name)
                If tmpitem.Selected Then
                    RotateFlipImage(tmpitem, RotateFlipType.Rotate270FlipNone, -1L, tmpUndo1)
                End If
                gStatusProgressbar.Visible = True
                gStatusProgressbar.Maximum = Listview.SelectedItems.Count
                ctr += 1
                gStatusProgressbar.Value = ctr
            Next
        End If

        ' A parent that gathered no subitems is dropped, so an empty group never reaches the undo
        ' list.
        If Not tmpUndo1 Is Nothing AndAlso tmpUndo1.Subitems.Count > 0 Then
            'add to undo Collection
            AddToUndo(tmpUndo1, Nothing)
        End If
        gStatusProgressbar.Visible = False
    End Sub
    ''' <summary>
    ''' dreht die Bilder nach rechts
    ''' </summary>
    ''' <param name="sender">Object</param>
    ''' <param name="e">Eventargs</param>
    Friend Sub mnuRotateRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotateRight.Click
        Dim tmpitem As ListViewItem
        Dim tmpUndo1 As clsUndo
        If (Listview.VirtualMode = True AndAlso Listview.ColSelected.Count > 1) OrElse _
            (Listview.VirtualMode = False AndAlso Listview.SelectedItems.Count > 1) Then
            tmpUndo1 = AddToUndo("", "", GetLang("Rotate", "Drehen", "general"), clsUndo.EnumActionType.RotateRight, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "") 'don't add to Undo Collection yet. Is done in Next Sub.
        Else
            tmpUndo1 = Nothing
        End If
        Dim ctr As Integer
        Dim ctrcols As Integer
        If Listview.VirtualMode = True Then
            For Each tmpitem In Listview.ColSelected
                If tmpitem.Selected Then
                    Try
                        RotateFlipImage(tmpitem, RotateFlipType.Rotate90FlipNone, -1L, tmpUndo1)
                    Catch ex As Exception
                        MsgBox(MakeErrText(ex, "", False))
                    End Try
                End If

                gStatusProgressbar.Visible = True
                ' Here every ColSelected entry advances the progress bar, including ones that were
                ' skipped because they are not Selected.
                gStatusProgressbar.Maximum = Listview.ColSelected.Count
                ctrcols += 1
                gStatusProgressbar.Value = ctrcols
            Next
        Else
            For Each tmpitem In Listview.SelectedItems
                Try
                    ' In non-virtual mode every entry of SelectedItems is rotated without
                    ' rechecking Selected.
                    RotateFlipImage(tmpitem, RotateFlipType.Rotate90FlipNone, -1L, tmpUndo1)
                Catch ex As Exception
                    MsgBox(MakeErrText(ex, "", False))
                End Try

                gStatusProgressbar.Visible = True
                gStatusProgressbar.Maximum = Listview.SelectedItems.Count
                ctr += 1
                gStatusProgressbar.Value = ctr
            Next
        End If
        If Not tmpUndo1 Is Nothing AndAlso tmpUndo1.Subitems.Count > 0 Then
            'add to undo Collection
            AddToUndo(tmpUndo1, Nothing)
        End If
        gStatusProgressbar.Visible = False
    End Sub
    Public Sub UndoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UndoToolStripMenuItem.Click
        ' An empty undo list disables the undo item on this form and, if one is open, on the
        ' viewer form.
        If Undo.Count = 0 Then
            UndoToolStripMenuItem.Enabled = False
            If _frmViewer IsNot Nothing Then _frmViewer.UndoToolStripMenuItem.Enabled = False
            Exit Sub 'nothing to Undo
        Else
            If _blnIsRenaming Then
                MessageBox.Show(GetLang("DontClickSoFast", "Bitte clicken Sie nicht so schnell", Me), "Attention!", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Exit Sub
            Else
                SubUndo(Undo)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Without Parent, removes only the newest entry, raises UpdateUndo and then reverts the entry.
    ''' With Parent, reverts every entry of colUndo in order. A non-Nothing ftpProps sends an entry
    ''' to the FTP variant.
    ''' </summary>
    Private Sub SubUndo(ByRef colUndo As clsCol.clsColUndo, Optional ByVal Parent As clsUndo = Nothing)
        If Parent Is Nothing Then
            Dim objtmp As clsUndo = Undo(Undo.Count - 1)
            ' The entry is taken off the list and UpdateUndo is raised before the action is
            ' reverted.
            Undo.RemoveAt(Undo.Count - 1)
            UpdateUndo(Me, New System.EventArgs)
            If objtmp.ftpProps Is Nothing Then
                SubUndo2(objtmp, Nothing)
            Else
                SubUndo2FTP(objtmp, Nothing)
            End If

        Else
            For Each u As clsUndo In colUndo
                If u.ftpProps Is Nothing Then
                    SubUndo2(u, Parent)
                Else
                    SubUndo2FTP(u, Parent)
                End If

            Next
        End If

    End Sub

End Class
