' Searches a chosen folder for file and folder names that match plain text or a regular
' expression, lists the hits, and can rename them by replacing the matched text. A search fills
' the _fFind array and the list view together, one entry per hit, so an index means the same entry
' in both. Search next, single replace and replace all all work through that shared index,
' _ifFind. Changing the folder, mask, search text or options resets the result array through
' ResetSearch, and CheckIfReplace then turns the replace controls on or off. The form is hidden
' rather than closed, so one instance is reused by Search and Search_Replace.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Collections.Specialized
Imports System.Xml
Public Class frmSRFiles
    Implements IFrmLang
    Public blnFolderExists As Boolean
    ''' <summary>
    ''' Full paths of the current hits, in the same order as the list view items; a renamed entry is
    ''' set to Nothing.
    ''' </summary>
    Private _fFind() As String
    ''' <summary>
    ''' Current position in _fFind and lvSearch, or the hit count while a search is being filled.
    ''' </summary>
    Private _ifFind As Integer
    Private _Changed As Boolean
    Private _Closed As Boolean
    ''' <summary>
    ''' True after a search found hits, which makes the search button step to the next hit instead
    ''' of searching again.
    ''' </summary>
    Private _blnSearchNext As Boolean
    ''' <summary>
    ''' Compiled search pattern, or Nothing when the pattern text does not parse or regex mode is
    ''' off.
    ''' </summary>
    Private _RegEx As Regex
    Private _LastEMove As MouseEventArgs
    ''' <summary>
    ''' _blnSearchBak mirrors the mnuShowBack menu item; _SelLVItem is the item currently shown in
    ''' pink.
    ''' </summary>
    Private _blnSearchBak As Boolean, _SelLVItem As ListViewItem

    Private _application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    Const ClassName As String = "frmSRFiles"

    Public Sub New(ByRef app As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
        InitializeComponent()
        _application = app
    End Sub

    Public Property blnClosed() As Boolean
        Get
            Return _Closed
        End Get
        Set(ByVal Value As Boolean)
            _Closed = Value
        End Set
    End Property


    Public Property Changed() As Boolean
        Get
            Return _Changed
        End Get
        Set(ByVal Value As Boolean)
            _Changed = Value
        End Set
    End Property

    Private Sub frmSRFiles_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Stores the form rectangle as text, which frmSRFiles_Load reads back through
        ' strBoundsToRect.
        SaveSetting("PhotoPrinter", "Settings", "frmSRFilesBounds", Me.Bounds.ToString)
    End Sub
    Private Sub CMnuRegExSearchMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Inserts the regex token from the clicked menu item at the caret, replacing any selected
        ' text.
        txtSearch.SelectedText = CType(sender, ToolStripItem).Text
    End Sub
    Private Sub CMnuRegExSearchCreditsItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        MsgBox(CType(sender, ToolStripItem).ToolTipText)
    End Sub
    Private Sub CMnuRegExReplaceMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        txtreplace.SelectedText = CType(sender, ToolStripItem).Text
    End Sub
    ''' <summary>
    ''' Opens the form in search-only mode for path. Setting the folder first runs the folder checks
    ''' and resets earlier results, and clearing the replace text also clears the new-name column.
    ''' </summary>
    Public Sub Search(ByVal path As String)
        Me.txtFolder.Text = path
        txtFolder_TextChanged(Me, New EventArgs) ' Pfad aktualisieren

        _Changed = False 'nichts geändert
        _Closed = False 'geöffnet
        mnuReplaceOn.Checked = False
        txtreplace.Text = ""
        txtreplace_TextChanged(Me, Nothing)
        Try
            Me.Show()
            Me.BringToFront()
        Catch ex As ObjectDisposedException
            MsgBox(GetLang("ObjectDisposed", "Das Fenster wurde bereits gelöscht!", Me))
        End Try

    End Sub
    ''' <summary>
    ''' Same as Search but with replace mode on, so the replace box and buttons can be enabled once
    ''' results exist.
    ''' </summary>
    Public Sub Search_Replace(ByVal path As String)
        Me.txtFolder.Text = path
        txtFolder_TextChanged(Me, New EventArgs)

        _Changed = False 'nichts geändert
        _Closed = False 'geöffnet
        mnuReplaceOn.Checked = True
        CheckIfReplace()
        Try
            Me.Show()
            Me.BringToFront()
        Catch ex As ObjectDisposedException
            MsgBox(GetLang("ObjectDisposed", "Das Fenster wurde bereits gelöscht!", Me))
        End Try

    End Sub

    ''' <summary>
    ''' Any close sets _Closed. A close by the user is cancelled and the form is hidden, so the
    ''' instance and its controls stay usable for the next Search call unless gShutdown is set.
    ''' </summary>
    Private Sub frmSRFiles_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        _Closed = True
        If e.CloseReason = CloseReason.UserClosing And Not gShutdown Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Every edit to the search text, and every option change routed here, drops old results. In
    ''' regex mode the pattern is compiled right away, so an invalid pattern disables the search
    ''' button and shows the parser message in the status label.
    ''' </summary>
    Private Sub txtSearch_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles txtSearch.TextChanged
        If txtSearch.Text.Length > -1 Then
            ResetSearch()
            If Not chkRegEx.Checked AndAlso txtSearch.Text.Length > 0 Then
                btnSearch.Enabled = True
            Else
                Try
                    ' With chkOptionCompare checked the match is case-sensitive; otherwise case is
                    ' ignored.
                    _RegEx = New Regex(txtSearch.Text, _
                            If(chkOptionCompare.Checked, RegexOptions.None, RegexOptions.IgnoreCase))
                    btnSearch.Enabled = True
                    tslbl1.Text = ""
                Catch ex As Exception
                    tslbl1.Text = ex.Message
                    btnSearch.Enabled = False
                    _RegEx = Nothing
                End Try

            End If
        Else
            btnSearch.Enabled = False
        End If
        ' Keeps the parser error visible only while regex mode is on with text that did not
        ' compile.
        If Not (chkRegEx.Checked AndAlso txtSearch.Text.Length > 0 AndAlso _RegEx Is Nothing) Then tslbl1.Text = ""
        tspb1.Value = 0
    End Sub


    ''' <summary>
    ''' Drops all hits and leaves search-next mode. The list view items stay until the next search
    ''' clears them.
    ''' </summary>
    Private Sub ResetSearch()
        _blnSearchNext = False
        ' An empty array with upper bound -1, which the other methods test for "no results".
        ReDim _fFind(-1)
        _ifFind = 0
        CheckIfReplace()
        btnSearch.Text = GetLang("Search", "Suchen", Me)
    End Sub
    Private _strOldSearch As String
    ''' <summary>
    ''' With the same search text and search-next mode on, a click moves to the next hit that has
    ''' not been renamed yet. Otherwise it runs a new search over the folder and fills _fFind and
    ''' lvSearch.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles btnSearch.Click
        Dim strFile() As String, strFolder() As String
        Try

            Dim intFolder As Integer
            Dim blnAbort As Boolean
            Dim Filename As String

            Me.Cursor = Cursors.WaitCursor


            ' Renamed entries are Nothing in _fFind, so the loop steps past them. After as many
            ' steps as there are entries with no live hit found, every entry counts as replaced.
            If _strOldSearch = txtSearch.Text And _blnSearchNext Then
                Do Until Filename IsNot Nothing
                    intFolder += 1
                    Filename = SearchNext(1, blnAbort)
                    ' Example: with three entries all renamed, the third step returns Nothing with
                    ' intFolder = 3 = upper bound 2 + 1, so the loop ends.
                    If (Filename Is Nothing AndAlso intFolder = _fFind.GetUpperBound(0) + 1) Or blnAbort Then
                        If Not blnAbort Then MsgBox(GetLang("AllEntriesReplaced", "Alle Einträge wurden ersetzt!", "general"))
                        ReDim _fFind(-1)
                        _ifFind = 0
                        ' With the array now empty, SearchNext takes its reset branch, which
                        ' restores the search button caption and state.
                        SearchNext(1)
                        Exit Sub
                    End If
                Loop
                Exit Sub
            End If
            _strOldSearch = txtSearch.Text


            ' Nothing is searched when the folder is missing, or when regex mode is on and the
            ' pattern did not compile.
            If Not blnFolderExists Then Exit Sub
            If (chkRegEx.Checked AndAlso _RegEx Is Nothing) Then Exit Sub

            Try
                _ifFind = 0
                If mnuSearchFilesOnly.Checked OrElse mnuSearchFilesAndFolders.Checked Then
                    ' The mask only filters files; folders are always listed with "*" and then
                    ' tested by name.
                    strFile = Directory.GetFiles(txtFolder.Text, TxtMask.Text, _
                        If(chkRekursive.Checked, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                Else
                    ReDim strFile(-1)
                End If

                If mnuSearchFoldersOnly.Checked OrElse mnuSearchFilesAndFolders.Checked Then
                    strFolder = Directory.GetDirectories(txtFolder.Text, "*", _
                        If(chkRekursive.Checked, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                Else
                    ReDim strFolder(-1)
                End If
                If strFile.GetUpperBound(0) > -1 OrElse strFolder.GetUpperBound(0) > -1 Then
                    ReDim _fFind(-1)
                    lvSearch.Items.Clear()

                    ' One progress step per name. For example, 2 folders and 5 files give a
                    ' maximum of 7.
                    tspb1.Maximum = strFolder.GetUpperBound(0) + 1 + strFile.GetUpperBound(0) + 1
                    tspb1.Minimum = 0
                    tspb1.Value = 0
                    tspb1.Visible = True
                    ' Folders are added before files, so folder hits come first in both _fFind and
                    ' the list view.
                    For Each Filename In strFolder
                        tspb1.Value += 1
                        SearchStringForMatch(Filename, _strOldSearch)
                    Next

                    For Each Filename In strFile
                        tspb1.Value += 1
                        SearchStringForMatch(Filename, _strOldSearch)
                    Next Filename
                    lvSearch.AutoResizeColumns(System.Windows.Forms.ColumnHeaderAutoResizeStyle.ColumnContent)
                    MsgBox(CStr(_ifFind) & " " & _
                            GetLang("FilesFolderFound", "Dateien und Ordner gefunden", Me))

                    ' Moves the cursor to the first hit and marks it pink, then turns the search
                    ' button into a search-next button.
                    If _ifFind > 0 Then
                        _blnSearchNext = True
                        btnSearch.Text = GetLang("SearchNext", "weitersuchen", Me)
                        _ifFind = 0
                        lvSearch.Items(_ifFind).EnsureVisible()
                        lvSearch.Items(_ifFind).BackColor = Color.Pink
                        _SelLVItem = lvSearch.Items(_ifFind)
                        CheckIfReplace()
                    End If
                Else
                    MsgBox(GetLang("NoFilesFound", "Keine Dateien gefunden!", Me))
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, ClassName & ".btnSearch_Click")
        Finally
            Me.Cursor = Cursors.Default
            tspb1.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Tests only the name part of path f. Names matched by RegExBak are skipped unless mnuShowBack
    ''' is checked.
    ''' </summary>
    Private Sub SearchStringForMatch(ByRef f As String, ByVal ltxtSearch As String)
        If Not _blnSearchBak AndAlso RegExBak.Match(Path.GetFileName(f)).Success Then
            Exit Sub
        End If
        Dim k As Integer
        If Not chkRegEx.Checked Then
            ' Empty plain search text counts as a match at position 1, so every name is passed on.
            If String.IsNullOrEmpty(ltxtSearch) Then
                k = 1
            Else
                k = Path.GetFileName(f).IndexOf(ltxtSearch, _
                        If(chkOptionCompare.Checked, StringComparison.CurrentCulture, _
                            StringComparison.CurrentCultureIgnoreCase))
            End If
            If k > -1 Then
                ChkFoundWholeWord(f, ltxtSearch, k)
            End If
        Else
            ' The matched text and its position go to the whole-word test, so that test checks the
            ' actual match and not the pattern.
            Dim m As Match = _RegEx.Match(Path.GetFileName(f))
            If m.Success Then
                k = m.Index
                ChkFoundWholeWord(f, m.Value, k)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds f as a hit when the text of length ltxtSearch.Length at position found is a whole word,
    ''' or when whole-word mode is off. Word borders are the start and end of the name and the
    ''' characters space, comma, period, semicolon and underscore.
    ''' </summary>
    Private Sub ChkFoundWholeWord(ByVal f As String, ByVal ltxtSearch As String, ByVal found As Integer)
        Dim blnFound As Boolean
        'nur ganzes Wort suchen aktiviert?
        Dim fn As String = Path.GetFileName(f)
        If Not chkHoleWord.Checked Then
            blnFound = True
        Else
            Dim blnFirstOk As Boolean, blnLastOk As Boolean
            'davor steht leerzeichen
            If found = 0 Then
                blnFirstOk = True
            ElseIf " ,.;_".IndexOf(fn.Substring(found - 1, 1)) > -1 Then
                blnFirstOk = True
            End If
            'danach ist ein leerzeichen
            If found + ltxtSearch.Length = fn.Length Then
                blnLastOk = True
            ElseIf " ,.;_".IndexOf(fn.Substring(found + ltxtSearch.Length, 1)) > -1 Then
                blnLastOk = True
            End If
            'devor leerzeichen und danch leerzeichen
            If blnFirstOk And blnLastOk Then blnFound = True
        End If
        ' _fFind grows by one slot per hit and a list view item is added with the same index.
        ' Replacing and stepping rely on these two indexes staying equal.
        If blnFound Then
            'found. Datei hinzufügen
            ReDim Preserve _fFind(_ifFind)
            _fFind(_ifFind) = f
            _ifFind += 1
            tslbl1.Text = GetLang("adding", "Füge hinzu ", Me) & " " & f
            ' The path serves as both key and text, so the item's Name keeps the original full
            ' path.
            Dim newItem As ListViewItem = lvSearch.Items.Add(f, f, "")
            If DirectoryExists(f) Then
                newItem.ImageKey = "ClosedFolder"
            Else
                newItem.ImageKey = "File"
            End If
            ' With replace text present, the second column shows the new name the rename would
            ' produce.
            If Not String.IsNullOrEmpty(txtSearch.Text) AndAlso Not String.IsNullOrEmpty(txtreplace.Text) Then
                newItem.SubItems.Add(GetReplaceString(Path.GetFileName(f)), Color.DarkGreen, Color.Beige, newItem.Font)
            End If
        End If
    End Sub

#Region "überarbeiten"
    ''' <summary>
    ''' Moves _ifFind by intStep (1 forward, 0 stay, -1 back) and returns the path at the new
    ''' position. At either end it asks whether to wrap around; refusing forward sets blnCancel.
    ''' With no results it resets the search button and returns Nothing.
    ''' </summary>
    Private Function SearchNext(Optional ByVal intStep As Integer = 1, _
            Optional ByRef blnCancel As Boolean = False) As String
        Dim strFolder As String = Nothing

        If Not _fFind Is Nothing AndAlso _fFind.GetUpperBound(0) > -1 Then
            If intStep = 1 Then
                ' The cursor only advances while it is below the last index; at the last index the
                ' wrap question is asked.
                If _ifFind < _fFind.GetUpperBound(0) Then
                    _ifFind += intStep
                    strFolder = GotoNextLVItem()
                Else
                    If MessageBox.Show(GetLang("LastFileReached", _
                    "Letzte Datei erreicht! Wieder bei der ersten starten?", _
                    Me), "Last file reached", MessageBoxButtons.YesNo, _
                            MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        _ifFind = 0
                        strFolder = GotoNextLVItem()
                    Else
                        blnCancel = True
                    End If
                End If

            ElseIf intStep = 0 Then
                ' Step 0 re-shows the current hit without moving.
                strFolder = GotoNextLVItem()
            ElseIf intStep = -1 Then
                If _ifFind > 0 Then
                    _ifFind += intStep
                    strFolder = GotoNextLVItem()
                Else
                    If MessageBox.Show(GetLang("FirstFileReached", _
                    "Erste Datei erreicht! Wieder bei der letzten starten?", _
                    Me), "First file reached", MessageBoxButtons.YesNo, _
                            MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        ' Going back from the first hit wraps to the last index.
                        _ifFind = _fFind.GetUpperBound(0)
                        strFolder = GotoNextLVItem()
                    End If
                End If

            End If
        Else
            _blnSearchNext = False
            If String.IsNullOrEmpty(txtSearch.Text) Then
                btnSearch.Enabled = False
            Else
                btnSearch.Enabled = True
            End If
            btnSearch.Text = GetLang("Search", "Suchen", Me)
            strFolder = Nothing
            CheckIfReplace()
        End If
        Return strFolder
    End Function

    ''' <summary>
    ''' Highlights the item at _ifFind, clears the previous highlight and returns the path at that
    ''' index, which is Nothing for an entry that was already renamed.
    ''' </summary>
    Private Function GotoNextLVItem() As String
        Dim strFolder As String = _fFind(_ifFind)
        If _SelLVItem IsNot Nothing Then _SelLVItem.BackColor = Color.White
        lvSearch.Items(_ifFind).EnsureVisible()
        lvSearch.Items(_ifFind).BackColor = Color.Pink
        _SelLVItem = lvSearch.Items(_ifFind)
        CheckIfReplace()
        Return strFolder
    End Function
#End Region

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub frmSRFiles_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load
        ' Restores the saved bounds, with the current bounds as the default on the first run.
        Bounds = strBoundsToRect(GetSetting("PhotoPrinter", "Settings", "frmSRFilesBounds", Me.Bounds.ToString, ""))
        ' Applies the initial state of the replace menu to the replace controls.
        mnuReplaceOn_CheckedChanged(sender, e)
        btnSearch.Enabled = False
        btnShowRegExReplace.Enabled = False
        btnShowRegExSearch.Enabled = False
        btnLoadSelected.Enabled = False

        btnSearch.Enabled = True
        Initlang("")
        ' The no-undo warning is shown only once, because the flag is stored as False right after.
        If CBool(GetSetting("PhotoPrinter", "Settings", "frmSRFilesFirstShow", CStr(True), "")) Then
            MsgBox(GetLang("frmSRFilesFirstShowNoUndo", _
                "Änderungen an Dateiname können nicht rückgängig gemacht werden!" _
                & vbCrLf & "Es werden keine Dateien gelöscht!", Me))
            SaveSetting("PhotoPrinter", "Settings", "frmSRFilesFirstShow", CStr(False))
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the new-name column of every listed item from the current replace text, adding
    ''' the column where an item lacks it.
    ''' </summary>
    Private Sub txtreplace_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles txtreplace.TextChanged
        CheckIfReplace()
        For Each item As ListViewItem In lvSearch.Items
            If item.SubItems.Count > 1 Then
                item.SubItems(1).Text = GetReplaceString(Path.GetFileName(item.Text))
            Else
                item.SubItems.Add(GetReplaceString(Path.GetFileName(item.Text)), Color.DarkGreen, Color.Beige, New Font("Arial", 8))
            End If
        Next
        lvSearch.AutoResizeColumns(System.Windows.Forms.ColumnHeaderAutoResizeStyle.ColumnContent)
    End Sub

    ''' <summary>
    ''' Replacing is allowed only when there is search text, replace mode is on, the folder exists
    ''' and at least one hit is present.
    ''' </summary>
    Private Sub CheckIfReplace()
        If Not String.IsNullOrEmpty(txtSearch.Text) AndAlso mnuReplaceOn.Checked AndAlso _
        DirectoryExists(txtFolder.Text) AndAlso _fFind IsNot Nothing AndAlso _fFind.GetUpperBound(0) > -1 Then
            txtreplace.Enabled = True
            txtreplace.ReadOnly = False
            btnSR.Enabled = True
            btnSRAll.Enabled = True
        Else
            txtreplace.Enabled = False
            btnSR.Enabled = False
            btnSRAll.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Keeps the on and off menu items opposite each other and sets the replace controls to match.
    ''' </summary>
    Private Sub mnuReplaceOn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuReplaceOn.CheckedChanged
        If Not mnuReplaceOn.Checked Then
            mnuReplaceOff.Checked = True
            btnSR.Enabled = False
            btnSRAll.Enabled = False
            txtreplace.Enabled = False
            _Label1_1.Enabled = False
            CheckIfReplace()
        Else
            mnuReplaceOff.Checked = False
            txtreplace.Enabled = True
            _Label1_1.Enabled = True
            CheckIfReplace()
        End If
    End Sub

    Private Sub mnuReplaceOff_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuReplaceOff.CheckedChanged
        ' Xor True inverts the value, so mnuReplaceOn always takes the opposite state of
        ' mnuReplaceOff.
        mnuReplaceOn.Checked = mnuReplaceOff.Checked Xor True
    End Sub


    Private Sub btnSR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles btnSR.Click
        SearchReplace(_ifFind)
    End Sub

    Private Sub SearchReplace(ByVal I As Integer)
        If _fFind.GetUpperBound(0) > -1 Then
            Dim strnewFilname As String
            ' Only the name is changed; the entry stays in its parent folder.
            Dim strOldFilename As String = If(_fFind(I) IsNot Nothing, Path.GetFileName(_fFind(I)), Nothing)
            If strOldFilename IsNot Nothing Then
                strnewFilname = GetReplaceString(strOldFilename)

                If Not String.IsNullOrEmpty(strnewFilname) Then
                    tslbl1.Text = GetLang("Replacing", "Ersetzt ", Me) & " " & _fFind(I)
                    Try
                        If DirectoryExists(_fFind(I)) Then
                            My.Computer.FileSystem.RenameDirectory(_fFind(I), strnewFilname)
                            ' Entries inside the renamed folder now lie under its new name.
                            For J As Integer = 0 To _fFind.GetUpperBound(0)
                                ' Example: renaming C:\P\Old to New turns a listed C:\P\Old\a.jpg
                                ' into C:\P\New\a.jpg. The separator check keeps C:\P\Older\b.jpg
                                ' unchanged.
                                If _fFind(J) IsNot Nothing AndAlso _fFind(J).StartsWith(_fFind(I) & Path.DirectorySeparatorChar, StringComparison.Ordinal) Then
                                    _fFind(J) = Path.Combine(Path.GetDirectoryName(_fFind(I)), strnewFilname) & _fFind(J).Substring(_fFind(I).Length)
                                End If
                            Next
                        Else
                            My.Computer.FileSystem.RenameFile(_fFind(I), strnewFilname)
                        End If
                        _Changed = True
                        ' The shown path is built from the old parent folder and the new name, and
                        ' the preview column is cleared because it no longer applies.
                        lvSearch.Items(I).Text = Path.Combine(Path.GetDirectoryName(_fFind(I)), strnewFilname)
                        If lvSearch.Items(I).SubItems.Count > 1 Then
                            lvSearch.Items(I).SubItems(1).Text = ""
                        End If
                        btnSR.Enabled = False
                        _fFind(I) = Nothing
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            End If
        Else
            ' Raised when there are no results at all.
            Throw New ApplicationException("No Nodes!")
        End If
    End Sub

    ''' <summary>
    ''' Builds the new name for f from the search and replace boxes, with the same case rule as the
    ''' search. An empty search text gives "".
    ''' </summary>
    Private Function GetReplaceString(ByVal f As String) As String
        Dim strnewFilname As String
        If Not String.IsNullOrEmpty(txtSearch.Text) Then
            If Not chkRegEx.Checked Then
                ' Start 1 and count -1 replace every occurrence. Binary compares case-sensitively
                ' and Text ignores case. For example, with case ignored, "img" replaced by "Foto"
                ' turns "IMG_IMG.jpg" into "Foto_Foto.jpg". In whole-word mode only occurrences
                ' between the word borders of ChkFoundWholeWord are replaced.
                If chkHoleWord.Checked Then
                    ' The lookbehind and lookahead use the same borders as ChkFoundWholeWord.
                    ' Doubling "$" keeps the replace text literal. For example, "a" becomes "b" in
                    ' "a_ab.jpg", giving "b_ab.jpg".
                    strnewFilname = Regex.Replace(f, "(?<=^|[ ,.;_])" & Regex.Escape(Me.txtSearch.Text) & "(?=$|[ ,.;_])", Me.txtreplace.Text.Replace("$", "$$"), _
                                If(chkOptionCompare.Checked, RegexOptions.None, RegexOptions.IgnoreCase))
                Else
                strnewFilname = Replace(f, Me.txtSearch.Text, Me.txtreplace.Text, 1, -1, _
                                If(chkOptionCompare.Checked, Microsoft.VisualBasic.CompareMethod.Binary, Microsoft.VisualBasic.CompareMethod.Text))
                End If
            Else
                ' In regex mode the replace text may use the group tokens $1 to $9 offered in
                ' cmnuRegExReplace.
                strnewFilname = _RegEx.Replace(f, txtreplace.Text)
            End If
        Else
            Return ""
        End If
        Return strnewFilname
    End Function

    ''' <summary>
    ''' Renames every entry in index order. Entries already renamed are passed over inside
    ''' SearchReplace, because their slot is Nothing.
    ''' </summary>
    Private Sub btnSRAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles btnSRAll.Click
        If _fFind.GetUpperBound(0) > -1 Then
            tspb1.Maximum = _fFind.GetUpperBound(0)
            For I As Integer = _fFind.GetLowerBound(0) To _fFind.GetUpperBound(0)
                tspb1.Value = I
                SearchReplace(I)
            Next
        Else
            btnSR.Enabled = False
            btnSRAll.Enabled = False
        End If
    End Sub

    Private Sub chkRegEx_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles chkRegEx.CheckedChanged
        If chkRegEx.Checked Then
            btnShowRegExReplace.Enabled = True
            btnShowRegExSearch.Enabled = True
        Else
            btnShowRegExReplace.Enabled = False
            btnShowRegExSearch.Enabled = False
            _RegEx = Nothing
        End If
        txtSearch_TextChanged(sender, e)
    End Sub

    Private Sub chkHoleWord_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles chkHoleWord.CheckedChanged
        txtSearch_TextChanged(sender, e)
    End Sub

    Private Sub chkOptionCompare_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles chkOptionCompare.CheckedChanged
        txtSearch_TextChanged(sender, e)
    End Sub

    Private Sub btnShowRegExReplace_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnShowRegExReplace.MouseDown
        cmnuRegExReplace.Show(Me.btnShowRegExReplace.PointToScreen(e.Location))
    End Sub

    Private Sub btnShowRegExSearch_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnShowRegExSearch.MouseDown
        cmnuRegExSearch.Show(Me.btnShowRegExSearch.PointToScreen(e.Location))
    End Sub

    ''' <summary>
    ''' Applies the language to the form, selects the help file, and rebuilds both regex menus and
    ''' the list view columns from the language files.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        Dim oReg As XmlDocument = New XmlDocument
        If Language <> "" Then ClsGlobal.Language(True) = Language
        ClsGlobal.InitLang(Me, 0, "")
        ' For example, the language "English" gives BrabeTroEnglish.chm, and German
        ' gives BrabeTro.chm.
        Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language(True) = "Deutsch", ".", ClsGlobal.Language(True) & ".") & "chm"
        ' German uses RegexSyntax.xml. Other languages add the language name to the file name.
        oReg.Load(Path.Combine(My.Application.Info.DirectoryPath, "RegexSyntax" & If(ClsGlobal.Language(True) = "Deutsch", "", ClsGlobal.Language(True)) & ".xml"))
        ' Each child of the root element must contain "character" and "description" elements; the
        ' character becomes a menu item and the description its tooltip.
        Dim myNode As XmlElement = oReg.Item("root")
        Dim c As String
        Dim s As String, myTIP As ToolStripItem
        Dim XN As XmlNode
        Me.cmnuRegExSearch.Items.Clear()
        cmnuRegExSearch.ShowItemToolTips = True
        For Each XN In myNode.ChildNodes
            c = XN.Item("character").InnerText
            If c = "k" Then Debugger.Break()
            s = XN.Item("description").InnerText
            LineBreak(s, 80)
            myTIP = cmnuRegExSearch.Items.Add(c.Trim)
            myTIP.ToolTipText = s
            myTIP.AutoToolTip = False
            AddHandler myTIP.Click, AddressOf CMnuRegExSearchMenuItem_Click
        Next
        cmnuRegExSearch.Items.Add(New ToolStripSeparator)
        myTIP = cmnuRegExSearch.Items.Add(GetLang("Credits", "Credits", Me))
        'Get Credits
        XN = oReg.ChildNodes(0).NextSibling
        ' Looks for the first comment node that follows the first top-level node of the XML file;
        ' its text becomes the credits tooltip. With no such comment the credits item has no
        ' tooltip.
        Do Until XN Is Nothing OrElse XN.NodeType = XmlNodeType.Comment
            XN = XN.NextSibling
            If XN Is Nothing Then Exit Do
        Loop
        If Not IsNothing(XN) Then
            myTIP.ToolTipText = XN.InnerText
        End If
        AddHandler myTIP.Click, AddressOf CMnuRegExSearchCreditsItem_Click
        cmnuRegExReplace.ShowItemToolTips = True
        cmnuRegExReplace.Items.Clear()
        ' The replace menu offers the group references $1 to $9.
        For i As Integer = 1 To 9
            myTIP = cmnuRegExReplace.Items.Add("$" & i)
            myTIP.ToolTipText = "Loads Text in () from search."
            AddHandler myTIP.Click, AddressOf CMnuRegExReplaceMenuItem_Click
        Next
        ' Columns are rebuilt on every language change: column 0 holds the path and column 1 the
        ' new name.
        lvSearch.Columns.Clear()
        lvSearch.Columns.Add(GetLang("FileName", "Dateiname", "general"), 100, _
                HorizontalAlignment.Left)
        lvSearch.Columns.Add(GetLang("NewName", "NeuerName", "general"), 100, _
                HorizontalAlignment.Left)
    End Sub

    ''' <summary>
    ''' A folder text that is empty, invalid or does not exist makes blnFolderExists False. The
    ''' validation step then runs at once, instead of waiting for focus to leave.
    ''' </summary>
    Private Sub txtFolder_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles txtFolder.TextChanged
        If txtFolder.Text <> "" Then
            Try
                blnFolderExists = DirectoryExists(Me.txtFolder.Text)
            Catch
                'this will catch any exceptions if the string passed does not conform 
                'to the path rules, or if the dir does not exist, etc.
                blnFolderExists = False
            End Try
        Else
            blnFolderExists = False
        End If
        txtFolder_Validating(sender, New System.ComponentModel.CancelEventArgs)
    End Sub

    ''' <summary>
    ''' Enables the search inputs only for an existing folder and always ends with ResetSearch, so
    ''' results never outlive a change to the folder or recursion option.
    ''' </summary>
    Private Sub txtFolder_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) _
    Handles txtFolder.Validating
        If blnFolderExists AndAlso txtFolder.Text <> "" Then
            TxtMask.Enabled = True
            txtreplace.Enabled = False
            txtSearch.Enabled = True
            txtSearch.ReadOnly = False
            If Not String.IsNullOrEmpty(txtSearch.Text) Then
                btnSearch.Enabled = True
            End If
        Else
            txtSearch.Enabled = False
            txtreplace.Enabled = False
            TxtMask.Enabled = False
            btnSR.Enabled = False
            btnSRAll.Enabled = False
            btnSearch.Enabled = False
        End If
        ' The mask box is enabled for an existing folder even when the path text check above
        ' fails.
        If blnFolderExists Then
            TxtMask.Enabled = True
        End If
        ResetSearch()
    End Sub

    ''' <summary>
    ''' A mask change drops results just like a change to the search text does, then runs the mask
    ''' checks.
    ''' </summary>
    Private Sub TxtMask_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles TxtMask.TextChanged
        txtSearch_TextChanged(sender, e)
        txtMask_Validating(sender, New System.ComponentModel.CancelEventArgs)
    End Sub
    Private Sub txtMask_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) _
    Handles TxtMask.Validating

        Dim blnMaskReadOnly As Boolean
        ' An empty mask or a missing folder makes the search text read-only and turns off
        ' searching and replacing.
        If String.IsNullOrEmpty(TxtMask.Text) OrElse Not blnFolderExists Then
            blnMaskReadOnly = True
        Else
            blnMaskReadOnly = False
            txtSearch.Enabled = True
            txtSearch.ReadOnly = False
        End If
        If blnMaskReadOnly Then
            txtSearch.ReadOnly = True
            txtreplace.ReadOnly = True
            btnSR.Enabled = False
            btnSearch.Enabled = False
            btnSRAll.Enabled = False

        End If
        ResetSearch()
    End Sub

    ''' <summary>
    ''' Setting txtFolder.Text starts the same validation chain as typing a path.
    ''' </summary>
    Private Sub btnSelFldr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelFldr.Click
        If FBD1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtFolder.Text = FBD1.SelectedPath
        End If
    End Sub

    Private Sub chkRekursive_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRekursive.CheckedChanged
        txtFolder_Validating(sender, New System.ComponentModel.CancelEventArgs)
    End Sub
    ''' <summary>
    ''' loads the selected files from the search
    ''' </summary>
    ''' <remarks></remarks>
    Public Class LoadFilesEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' gets an array of the chosen files/folders
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly FileList As StringCollection
        Public Sub New(ByVal FileList As StringCollection)
            Me.FileList = FileList
        End Sub
    End Class
    Public Class FolderSelectedEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' gets the selected Folder
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Folder As String
        Public Sub New(ByVal Folder As String)
            Me.Folder = Folder
        End Sub
    End Class

    ''' <summary>
    ''' LoadFiles carries the paths of selected file items; FolderSelected carries one folder path.
    ''' </summary>
    Public Event LoadFiles(ByVal sender As Object, ByVal e As LoadFilesEventArgs)
    Public Event FolderSelected(ByVal Sender As Object, ByVal e As FolderSelectedEventArgs)

    ''' <summary>
    ''' Selected files are sent together in one LoadFiles event. A folder is reported only when it
    ''' is the single selected item.
    ''' </summary>
    Private Sub btnLoadSelected_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLoadSelected.Click
        Dim Files As New StringCollection
        For Each lvitem As ListViewItem In lvSearch.SelectedItems
            If lvitem.ImageKey = "File" Then
                Files.Add(lvitem.Text)
            ElseIf lvitem.ImageKey = "ClosedFolder" AndAlso lvSearch.SelectedItems.Count = 1 Then
                RaiseEvent FolderSelected(sender, New FolderSelectedEventArgs(lvitem.Text))
            End If
        Next
        If Files.Count > 0 Then
            RaiseEvent LoadFiles(sender, New LoadFilesEventArgs(Files))
        End If
    End Sub

    ''' <summary>
    ''' The item under the mouse becomes the current item; a folder item also raises FolderSelected.
    ''' </summary>
    Private Sub lvSearch_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvSearch.DoubleClick
        Dim p As Point = lvSearch.PointToClient(MousePosition)
        _SelLVItem = lvSearch.GetItemAt(p.X, p.Y)
        If _SelLVItem IsNot Nothing AndAlso _SelLVItem.ImageKey = "ClosedFolder" Then
            RaiseEvent FolderSelected(sender, New FolderSelectedEventArgs(_SelLVItem.Text))
        End If
    End Sub

    ''' <summary>
    ''' Turns the load button on or off by the number of checked items.
    ''' </summary>
    Private Sub lvSearch_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lvSearch.ItemCheck
        If lvSearch.CheckedItems.Count > 0 Then
            btnLoadSelected.Enabled = True
        Else
            btnLoadSelected.Enabled = False
        End If
    End Sub

    Private Sub CheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnucheckAll.Click
        For Each lvItem As ListViewItem In lvSearch.Items
            lvItem.Checked = True
        Next

    End Sub

    Private Sub mnuUncheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUncheckAll.Click
        For Each lvItem As ListViewItem In lvSearch.Items
            lvItem.Checked = False
        Next
    End Sub

    ''' <summary>
    ''' Focuses the list first, so the selection is shown as active.
    ''' </summary>
    Private Sub mnuSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSelectAll.Click
        lvSearch.Select()
        For Each lvItem As ListViewItem In lvSearch.Items
            lvItem.Selected = True
        Next
    End Sub

    ''' <summary>
    ''' Loading and deleting are possible only while at least one item is selected.
    ''' </summary>
    Private Sub lvSearch_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles lvSearch.ItemSelectionChanged
        If lvSearch.SelectedItems.Count > 0 Then
            btnLoadSelected.Enabled = True
            mnuDelete.Enabled = True
        Else
            btnLoadSelected.Enabled = False
            mnuDelete.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Makes the three search-scope items act like option buttons: only the clicked one stays
    ''' checked.
    ''' </summary>
    Private Sub mnuOpt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSearchFoldersOnly.Click, mnuSearchFilesOnly.Click, mnuSearchFilesAndFolders.Click
        Dim tool As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        mnuSearchFilesAndFolders.Checked = False
        mnuSearchFilesOnly.Checked = False
        mnuSearchFoldersOnly.Checked = False
        tool.Checked = True
    End Sub

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    Private Sub mnuShowBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowBack.Click
        ' When checked, names that match RegExBak are included in the next search.
        _blnSearchBak = mnuShowBack.Checked
    End Sub

    ''' <summary>
    ''' After one confirmation, deletes every selected entry from disk and from the list. The path
    ''' is read from the item Name, which holds the path at the time it was found. Folders are
    ''' removed with Directory.Delete, which handles only empty folders.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Try
            If lvSearch.SelectedItems.Count > 0 Then
                If MessageBox.Show(String.Format(GetLang("ReallyDeleteFiles", _
                        "Möchten Sie wirklich {0} Dateien löschen?" & vbCrLf & _
                        "Diese Operation kann nicht rückgängig gemacht werden!", "general"), _
                        lvSearch.SelectedItems.Count), "Really Delete", _
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                        MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    tspb1.Maximum = lvSearch.SelectedItems.Count
                    tspb1.Value = 0
                    ' Removing the item shrinks SelectedItems, so index 0 is always the next entry
                    ' to delete.
                    Do While lvSearch.SelectedItems.Count > 0
                        If File.Exists(lvSearch.SelectedItems(0).Name) Then
                            File.Delete(lvSearch.SelectedItems(0).Name)
                        Else
                            Directory.Delete(lvSearch.SelectedItems(0).Name)
                        End If
                        lvSearch.SelectedItems(0).Remove()
                        tspb1.Value += 1
                    Loop
                    ResetSearch()
                End If
            End If
        Catch ex As Exception
            ' Items may be gone already, so the results are dropped here too.
            ResetSearch()
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
