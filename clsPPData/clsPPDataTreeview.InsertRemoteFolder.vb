' Inserts remote FTP/WebDAV folders or single remote files into the picture database as categories
' and pictures, copies a parent category with its pictures and child categories, and handles the
' tree view's mouse, focus, context-menu, delete and drag-leave events. Both insert methods open
' the connection and start a transaction only when none exists yet. They commit, roll back or
' close only what they opened themselves, so recursive calls share the caller's transaction.
' InsertFolder sets DBPP.blnDontUpdate while it walks the listing and calls UpdateAll once at the
' end. The focus handlers use _blnLostFocus, _blnFirstFocus and _ignoreFocus to decide when the
' selection is reset.
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsGrafics
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.IO.Path
Imports System.Data.SQLite
Imports PictureListView

Partial Public Class clsPPDataTreeview
  Inherits TreeView
  Implements LibBrabeTro.IFrmLang

#Region "Eigenschaften"

#End Region

#Region "Methoden"
#Region "InsertFolder"
  ''' <summary>
  ''' Reads a remote listing, or wraps a single file as a one-entry listing, and inserts each
  ''' non-thumbnail file into the target category, optionally on worker threads. It then recurses
  ''' into subfolders with the same transaction. Because recurse and prompt are ByRef, choices made
  ''' in the dialog flow back to the caller and on into later recursive calls.
  ''' </summary>
  Friend Sub InsertFolder(ByVal ftpProps As clsFTPWebDav.FTPProps, _
     ByVal ParentCat As dsPP.ParentCategoriesRow, _
     Optional ByRef recurse As Boolean = True, _
     Optional ByRef prompt As Boolean = True, _
     Optional ByVal blnCreateNewCategory As Boolean = True, _
     Optional ByVal IsSlideShow As Boolean = False, _
     Optional ByVal Comment As String = "", _
     Optional ByVal Description As String = "", _
     Optional ByVal blnThumbsFast As Boolean = True, _
     Optional ByVal DTrans As SQLiteTransaction = Nothing)

    gStatus = "clsPPDataTreeview.InsertFolderStart"
    gBLNEsc = False
    Dim strUri As String = ftpProps.FullUri.ToString
    ' A server's node carries no file info: it is a folder.
    Dim blnIsFolder As Boolean = ftpProps.extFileInfo Is Nothing OrElse Not ftpProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.File
    ' Backup paths are dropped before the cursor, connection or transaction are touched, so there
    ' is nothing to restore.
    If RegExBak.IsMatch(strUri) Then Exit Sub
    Me.Cursor = Cursors.WaitCursor
    Dim strNewCat As String = GetFileName(strUri)
    ' The target starts as ParentCat's own category and is replaced by the newly created category
    ' when one is added.
    Dim strExistingCat As dsPP.CategoriesRow = ParentCat.CategoriesRowByParentCatCat_Cat
    Dim clsThread As clsThreadInsertOrUpdateItem = Nothing
    ' The helper exists only in multithread mode, and every later use of clsThread sits behind the
    ' same MultiThread check.
    If CType(_lvData, ucPictureListview).MultiThread Then clsThread = New clsThreadInsertOrUpdateItem
    Dim blnOpenedByMe As Boolean
    Dim blnTransByMe As Boolean
    ' The connection is opened only when it is closed, and blnOpenedByMe makes sure only the
    ' opening call closes it again.
    If DBPP.ConPP.State = ConnectionState.Closed Then
      DBPP.ConPP.Open()
      blnOpenedByMe = True
    End If
    Try
      'From here: Do not update, read from filesystem, update only at the end
      DBPP.blnDontUpdate = True
      ' A transaction passed in is reused. blnTransByMe marks ownership, so nested calls write
      ' into the outer transaction and never commit it.
      If DTrans Is Nothing Then
        DTrans = DBPP.ConPP.BeginTransaction
        blnTransByMe = True
      End If

      ' The dialog appears only for folders while prompting is on. In every other case a new
      ' category is always created, whatever value was passed in.
      If prompt AndAlso blnIsFolder Then
        Using frmInsertFolder As New frmInsertFolder
          With frmInsertFolder
            .chkUpdateExif.Checked = _blnUpdateExif
            .Text = GetLang("InsertFolder", "Ordner ", Me) & " " & ftpProps.FullUri.ToString
            .chkPrompt.Checked = prompt
            .chkRecurse.Checked = recurse
            .txtComment.Text = Comment
            .txtDescription.Text = Description

            .txtNewCat.Text = strNewCat
            .txtExistingCat.Text = strExistingCat.Name & " " & GetLang("TakeExistingCat", "nehmen", Me)
            .optCreateNewCat.Checked = True
            .rbtnFast.Checked = blnThumbsFast
            .rbtnSlow.Checked = Not blnThumbsFast
            If Comment = "" Then
              .optTakeExifComment.Checked = True
            Else
              .optComment.Checked = True
            End If

            If Description = "" Then
              .optTakeExifDescription.Checked = True
            Else
              .optDescription.Checked = True
            End If

            ' On Cancel the method exits, but Finally still runs: it commits an owned transaction,
            ' closes an owned connection and restores the cursor.
            If frmInsertFolder.ShowDialog = DialogResult.OK Then
              prompt = .chkPrompt.Checked
              recurse = .chkRecurse.Checked
              blnCreateNewCategory = .optCreateNewCat.Checked
              If blnCreateNewCategory Then
                strNewCat = .txtNewCat.Text
              End If
              Comment = .txtComment.Text
              Description = .txtDescription.Text
              ' Choosing the Exif option clears the text, so an empty Comment is passed on, which
              ' matches how an empty Comment preselects the Exif option above.
              If .optTakeExifComment.Checked Then
                Comment = ""
              End If
              If .optTakeExifDescription.Checked Then
                Description = ""
              End If
              blnThumbsFast = .rbtnFast.Checked
              _blnUpdateExif = .chkUpdateExif.Checked
            Else
              Exit Sub
            End If
          End With
        End Using
      Else
        blnCreateNewCategory = True
      End If

      SetStatusLabel(GetLang("InsertingFolder", "Füge ein Ordner ", Me) & strUri)
      'Neue Kategorie erstellen?
      If blnCreateNewCategory Then
        gStatus = "clsPPDataTreeview.InsertFolder AddCategory"
        ' The returned row becomes strExistingCat, so later slide-show positions and threaded
        ' inserts target the new category, and the tree gets a node for it.
        strExistingCat = DBPP.AddCategory(strNewCat, IsSlideShow, strUri, True, False, strExistingCat, ParentCat, DTrans)
        AddCategory(strExistingCat)
        DoEvents()
      End If

      Dim colDirectory() As String
      Dim lngNextPos As Long

      'Bilder einfügen
      If blnIsFolder Then
        ' For a folder, each listing line is parsed below; a single file becomes a one-element
        ' array so that the same loop handles both cases.
        colDirectory = clsFTPWebDav.ListDirectoryDetails(ftpProps)
      Else
        colDirectory = {ftpProps.extFileInfo.Name}
      End If
      If gStatusProgressbar IsNot Nothing Then
        ' Upper bound plus one is the entry count, for example 12 entries give Maximum 12. Skipped
        ' entries never advance Value.
        gStatusProgressbar.Maximum = colDirectory.GetUpperBound(0) + 1
        gStatusProgressbar.Value = 0
        gStatusProgressbar.Visible = True
      End If
      For Each strPic As String In colDirectory
        Dim strFullPath As String = strPic
        Dim FileInfo As clsFTPWebDav.ExtFileInfo
        If blnIsFolder Then
          FileInfo = New clsFTPWebDav.ExtFileInfo(strFullPath)
        Else
          FileInfo = ftpProps.extFileInfo
        End If

        If FileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.File Then
          If RegExThumb.IsMatch(FileInfo.Name) Then Continue For

          Dim FTPProps2 As clsFTPWebDav.FTPProps
          If blnIsFolder Then
            ' The folder's props are copied and File is set to the entry, so FullUri points at
            ' that file; a single file reuses the original props.
            FTPProps2 = New clsFTPWebDav.FTPProps(ftpProps)
            FTPProps2.extFileInfo = FileInfo
            FTPProps2.File = FileInfo.Name
          Else
            FTPProps2 = ftpProps
          End If
          ' The key is "user@uri", used both to look up the list view item and as the path handed
          ' to the insert, so one file seen under two accounts gives two keys.
          strFullPath = String.Concat(ftpProps.Credentials.UserName, "@", FTPProps2.FullUri.ToString)
          If Not (RegExBak.IsMatch(strFullPath) OrElse RegExThumb.IsMatch(strFullPath)) Then
            If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Value += 1
            SetStatusLabel(GetLang("InsertingFiles", "Füge ein ", Me) & strFullPath)
            gStatus = "clsPPDataTreeview.InsertFolder adding file: " & strFullPath

            Dim lvItem As ListViewItem
            If _lvData Is Nothing Then
              lvItem = Nothing
            Else
              ' The string indexer of ListView items returns Nothing when no item has this key,
              ' and the insert then receives Nothing.
              lvItem = CType(_lvData, ListView).Items.Item(strFullPath)
            End If
            Dim dtrCOP As dsPP.CategoriesOfPicturesRow = Nothing
            Dim lngPosition As Long
            ' Slide-show positions are fetched once from the database and then counted up in
            ' memory. If the next position is 5, the files get 5, 6, 7. Because 0 means "not
            ' fetched yet", a returned 0 is queried again.
            If ParentCat.IsSlideShow Then
              If lngNextPos = 0 Then
                lngNextPos = DBPP.getNextPositionOfCat(strExistingCat.ID, DTrans)
              Else
                lngNextPos += 1
              End If
              lngPosition = lngNextPos
            Else
              lngPosition = 0
            End If
            If CType(_lvData, ucPictureListview).MultiThread Then
              ' The loop waits while active threads reach gmaxThreadCount + 1, so up to
              ' gmaxThreadCount + 1 inserts run at once. For example, 4 allows 5. DoEvents keeps
              ' the UI responsive while it waits.
              Do While clsThread.ActiveThreadCount >= gmaxThreadCount + 1
                Thread.Sleep(100)
                DoEvents()
              Loop
              ' Threaded inserts get DBPP, the list view and the target category strExistingCat.
              ' The sequential call below passes ParentCat instead.
              clsThread.Start(DBPP, _lvData, strExistingCat, ParentCat, strFullPath, True, False, True, True, blnThumbsFast, False, _blnUpdateExif, True, Comment, Description, "", lvItem, dtrCOP, lngPosition, _
                              FTPProps2, DTrans)
            Else
              Dim dtrPic As dsPP.PicturesRow
              dtrPic = clsInsertOrUpdateItem.InsertOrUpdateItem(ParentCat, strFullPath, True, False, True, True, blnThumbsFast, False, _blnUpdateExif, True, Comment, Description, "", lvItem, dtrCOP, lngPosition, _
                              FTPProps2, DTrans)
            End If
          End If
        ElseIf recurse Then
          'Ist es ein Ordner? Dann Rekursion durchführen
          Dim FTPPropsFolder As New clsFTPWebDav.FTPProps(ftpProps.FullUri, "", FileInfo.Name, ftpProps.Credentials, ftpProps.Passive, ftpProps.ReadOnly, FileInfo)
          ' The subfolder props are built from the current URI and the entry name. The same DTrans
          ' is passed down, so the nested call does not own it and does not commit it.
          InsertFolder(FTPPropsFolder, ParentCat, recurse, prompt, blnCreateNewCategory, IsSlideShow, Comment, Description, blnThumbsFast, DTrans)
          ' The nested call's Finally sets blnDontUpdate back to False, so it is set to True again
          ' before the loop continues.
          DBPP.blnDontUpdate = True
        End If
        ' gBLNEsc is cleared at the start of each call, including nested ones. Once it is True,
        ' the loop stops after the current entry.
        If gBLNEsc Then Exit For
      Next
      If CType(_lvData, ucPictureListview).MultiThread Then
        Dim messageCounter As Int32
        ' The loop polls every 50 ms and shows progress as Maximum minus the active threads. After
        ' 200 polls, about 10 seconds, it asks the user; No leaves the loop with threads still
        ' running, and Yes restarts the count.
        Do While clsThread.ActiveThreadCount > 0
          Thread.Sleep(50)
          DoEvents()
          If clsThread.ActiveThreadCount <= 0 Then Exit Do
          If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Value = gStatusProgressbar.Maximum - clsThread.ActiveThreadCount
          messageCounter += 1
          If messageCounter > 10 * 20 Then
            If MessageBox.Show(GetLang("WaitingForThreadsToFinishTimeOut", "Es wurde bereits mehr als 10 Sekunden auf das Beenden aller Threads gewartet, " & vbNewLine &
                              "möchten Sie noch länger warten?", ClassName), "Wait", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then Exit Do
            messageCounter = 0
          End If
        Loop
      End If
      'ende
      DBPP.blnDontUpdate = False
      gStatus = "clsPPDataTreeview.InsertFolder UpdateAll"
      DBPP.UpdateAll(DTrans)
      DBPP.blnDontUpdate = True
      DBPP.Thumbs.Clear()
      DBPP.CategoriesOfPictures.Clear()
      DBPP.Favorites.Clear()
      DBPP.Pictures.Clear()
      If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False
      ' After committing, the flag is cleared so Finally does not commit a second time.
      If blnTransByMe Then
        gStatus = "clsPPDataTreeview.InsertFolder CommitTransAction"
        DTrans.Commit()
        DTrans.Dispose()
        DTrans = Nothing
        blnTransByMe = False
      End If

      'speicher freigeben
      GC.Collect()
    Catch ex As Exception
      ' The owned transaction is rolled back and the flag cleared before the exception is wrapped,
      ' so Finally does not commit it.
      If blnTransByMe Then
        DTrans.Rollback()
        DTrans.Dispose()
        DTrans = Nothing
        blnTransByMe = False
      End If
      Throw New ApplicationException("Error in clsPPDataTreeview.InsertFolder", ex)
    Finally
      ' This runs with the flag still set only when Try was left early, such as the Exit Sub after
      ' Cancel.
      If blnTransByMe Then
        gStatus = "clsPPDataTreeview.InsertFolder CommitTransAction"
        DTrans.Commit()
        DTrans.Dispose()
        DTrans = Nothing
        blnTransByMe = False
      End If
      If blnOpenedByMe Then
        DBPP.ConPP.Close()
      End If
      Me.Cursor = Cursors.Default
      ' blnDontUpdate is always reset here, which is why the recursion site re-enables it
      ' afterwards.
      DBPP.blnDontUpdate = False
    End Try
  End Sub
#End Region

#Region "InsertAndCopyPCat"
  'Füge eine neue Kategorie hinzu und kopiere alle Einträge in eine Parentcategory der übergebenen ParentCat
  Friend Function InsertAndCopyPCat(ByVal ParentParentCat As dsPP.ParentCategoriesRow, ByVal ParentCat As dsPP.ParentCategoriesRow, _
      Optional ByRef recurse As Boolean = True, Optional ByVal IsSlideShow As Boolean = False, _
      Optional ByVal blnKeepFolderName As Boolean = False, Optional ByRef DTrans As SQLiteTransaction = Nothing, _
      Optional ByVal blnInternalRecurse As Boolean = False) As dsPP.ParentCategoriesRow
    ' Creates a copy of ParentCat's category under ParentParentCat, copies its picture links with
    ' their positions, and, when recurse is set, repeats this for each child category. Ownership
    ' of the transaction and connection follows the same rules as in InsertFolder.
    gStatus = "clsPPDataTreeview.InsertAndCopyPCat Start"
    Dim strFolder As String
    Dim Result As dsPP.ParentCategoriesRow
    ' The folder path is copied only on request; otherwise the new category gets an empty folder.
    If blnKeepFolderName Then
      strFolder = ParentCat.Folder
    Else
      strFolder = ""
    End If
    ' Static, so the list survives across the recursive calls. Only the top-level call recreates
    ' it. It holds the copies made in this run, and children found in it are skipped, so a copy
    ' created under the source is not copied again.
    Static updatedPPCats As Collection(Of dsPP.CategoriesRow)
    Dim newName As String = ParentCat.CategoriesRowByParentCatCat_Cat.Name
    Dim newParentCat As dsPP.CategoriesRow = ParentParentCat.CategoriesRowByParentCatCat_Cat
    If Not blnInternalRecurse Then updatedPPCats = New Collection(Of dsPP.CategoriesRow)
    Dim blnOpenedByMe As Boolean
    Dim blnTransByMe As Boolean
    If DBPP.ConPP.State = ConnectionState.Closed Then
      DBPP.ConPP.Open()
      blnOpenedByMe = True
    End If
    Try
      If DTrans Is Nothing Then
        DTrans = DBPP.ConPP.BeginTransaction
        blnTransByMe = True
      End If
      SetStatusLabel(GetLang("InsertingAndCopiingPCat", "Füge ein Kategorie ", Me) & ParentCat.CategoriesRowByParentCatCat_Cat.Name)
      'Kopiere die neue Kategorie
      gStatus = "clsPPDataTreeview.InsertAndCopyPCat Add Category"
      ' The new category is created under ParentParentCat's category. Result starts as
      ' ParentParentCat.
      newParentCat = DBPP.AddCategory(newName, IsSlideShow, strFolder, True, False, newParentCat, ParentParentCat, DTrans)
      Result = ParentParentCat

      'Add the pictures
      gStatusProgressbar.Maximum = ParentCat.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows.GetUpperBound(0) + 1
      gStatusProgressbar.Value = 0
      gStatusProgressbar.Visible = True
      gStatus = "clsPPDataTreeview.InsertAndCopyPCat Add Pictures Start"
      ' The rows for ParentCat are loaded before its picture links are enumerated.
      DBPP.FilldsPPT(ParentCat.CategoriesRowByParentCatParentCat_Cat.ID, ParentCat, DTrans, False, False, False, False, False)
      For Each dtrCOP As dsPP.CategoriesOfPicturesRow In ParentCat.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows
        ' Maximum was taken before FilldsPPT ran, so the link count can differ; the guard keeps
        ' Value from going past Maximum.
        If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then
          gStatusProgressbar.Value += 1
        End If
        ' Links without a picture row are skipped. The others are added to the copy at their
        ' original position.
        If Not dtrCOP.PicturesRow Is Nothing Then
          gStatus = "clsPPDataTreeview.InsertAndCopyPCat Add Picture: " & dtrCOP.PicturesRow.Name
          DBPP.AddPicture(dtrCOP.PicturesRow, newParentCat, dtrCOP.Position, DTrans)
        End If
      Next
      gStatus = "clsPPDataTreeview.InsertAndCopyPCat Add Category"
      ' The tree node is added only after all pictures have been copied.
      AddCategory(newParentCat, False, False)
      updatedPPCats.Add(newParentCat)
      If recurse Then
        gStatus = "clsPPDataTreeview.InsertAndCopyPCat recurse"
        For Each dtrPCat As dsPP.ParentCategoriesRow In ParentCat.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatParentCat_Cat
          If Not updatedPPCats.Contains(dtrPCat.CategoriesRowByParentCatCat_Cat) Then
            gStatus = "clsPPDataTreeview.InsertAndCopyPCat recurse PCat: " & dtrPCat.ID
            DBPP.FilldsPPT(dtrPCat.CategoriesRowByParentCatCat_Cat.ID, dtrPCat, DTrans, False, False, False, False, False)
            ' The nested call gets the same ParentParentCat and returns it as Result, so each
            ' copied child is also placed under that same parent.
            Result = InsertAndCopyPCat(ParentParentCat, dtrPCat, recurse:=recurse, IsSlideShow:=IsSlideShow, blnKeepFolderName:=blnKeepFolderName, DTrans:=DTrans, blnInternalRecurse:=True)
            ParentParentCat = Result
          End If
        Next
      End If
      DoEvents(0)
      ' Only the top-level call hides the progress bar, so it stays visible across the recursion.
      If Not blnInternalRecurse Then
        gStatusProgressbar.Visible = False
      End If

      ' Only the owner commits. Finally then disposes the transaction and, because DTrans is
      ' ByRef, sets the caller's variable back to Nothing.
      If blnTransByMe Then DTrans.Commit()
    Catch eX As Exception
      If blnTransByMe Then DTrans.Rollback()
      Throw New ApplicationException("Error in clsPPDataTreeview.InsertAndCopyPCat", eX)
    Finally
      If blnTransByMe Then
        DTrans.Dispose()
        DTrans = Nothing
      End If
      If blnOpenedByMe Then DBPP.ConPP.Close()
    End Try
    Return Result
  End Function
#End Region

#End Region

#Region "Events"
#Region "New and Dispose"
  ''' <summary>
  ''' DBPP is disposed only if this control created it.
  ''' </summary>
  Private Sub clsPPDataTreeview_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
    If _blnDBPPCreated Then DBPP.Dispose()
  End Sub
#End Region

#Region "MouseEvents"
  Private Sub clsPPDataTreeview_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
    If gShutdown Then Exit Sub
    Dim ThisNode As TreeNode
    ThisNode = Me.GetNodeAt(e.Location)
    ' Left-click on a data node selects it at mouse down and clears any pending right-click node.
    ' Right-click on a data node other than _SelNode is only remembered, not selected.
    If Not ThisNode Is Nothing Then
      'Nicht mit ThisNode = SelectedNode arbeiten stattdessen ThisNode = New NodeProps
      'da sonst die rechten Maustaste aus ContextMenu (z.b. Laden oder Löschen) zweimal
      'hintereinander ausgeführt wird
      If e.Button = Windows.Forms.MouseButtons.Left _
           AndAlso TypeOf ThisNode.Tag Is DataNodeProps Then
        If Not ThisNode Is Me.SelectedNode Then Me.SelectedNode = ThisNode
        _RightClickedNode = Nothing
      ElseIf e.Button = Windows.Forms.MouseButtons.Right _
          AndAlso TypeOf ThisNode.Tag Is DataNodeProps _
          AndAlso Not ThisNode Is _SelNode Then
        _RightClickedNode = ThisNode
      Else
        _RightClickedNode = Nothing
      End If
    End If
  End Sub
#End Region

#Region "ContextMenu Events"
  Private Sub CMnuAddPicture_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMnuAddPicture.Click
    'Ist der Aktuelle Datensatz eine Kategorie?
    If Not _SelNode Is Nothing Then
      ' Each chosen file is inserted into _SelPCat with the default options. OnScrollFinished is
      ' called once after all files.
      Using OpenFD As New OpenFileDialog
        OpenFD.Multiselect = True
        Dim DR As DialogResult = OpenFD.ShowDialog
        If DR = Windows.Forms.DialogResult.OK Then
          For Each FileName As String In OpenFD.FileNames
            clsInsertOrUpdateItem.InsertOrUpdateItem(_SelPCat, FileName)
          Next
          If Not _lvData Is Nothing Then
            _lvData.OnScrollFinished()
          End If
        End If
      End Using

    End If
  End Sub
#End Region

#Region "LostFocus"
  Private Sub clsPPDataTreeview_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
    ' Setting _blnLostFocus makes the next GotFocus re-check the selection.
    _blnLostFocus = True
    _blnHasFocus = True
  End Sub
#End Region
#Region "GotFocus"
  'hasfocus = true wird auch aufgerufen, wenn das Formular aus dem Focus war
  'lostfocus wird jedoch nicht ausgelöst, wenn das Formular aus dem Focus ging
  Public Sub clsPPDataTreeview_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
    ' The check is skipped while focus handling is suppressed, for example during the delete
    ' confirmation, or while drawing is in progress.
    If gblnDontSelectFocus OrElse _ignoreFocus OrElse IsDrawing > 0 Then Exit Sub
    If _blnLostFocus OrElse _blnFirstFocus Then
      _blnFirstFocus = False
      _blnLostFocus = False
      ' The selection is reset when none exists or when the list view shows a different category
      ' than _SelPCat. TimerGotFocus then takes over.
      If _SelPCat Is Nothing OrElse (Not _lvData Is Nothing AndAlso _lvData.Category IsNot _SelPCat.CategoriesRowByParentCatCat_Cat) Then
        _SelNode = Nothing
        _SelPCat = Nothing
        TimerGotFocus.Start()
      End If
    End If
  End Sub
#End Region

#Region "MenuItem Delete Category"
  Private Sub cMnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cMnuDelete.Click
    If Not SelectedNode Is Nothing Then
      ' _ignoreFocus stops the message box's focus return from triggering GotFocus; Finally clears
      ' it even after an error.
      _ignoreFocus = True
      Try
        Dim NodeProps As DataNodeProps
        With SelectedNode
          If MessageBox.Show(String.Format(GetLang("reallyDelete", "Möchten Sie wirklich die Kategorie {0} löschen?", Me), .Text), _
              "Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = _
              System.Windows.Forms.DialogResult.Yes Then

            NodeProps = CType(.Tag, DataNodeProps)
            ' Tree nodes are removed before the database rows. DeleteParentCat gets no
            ' transaction, and errors are passed to HandleError instead of propagating.
            RemoveNodesOfParentCategory(NodeProps.ParentCategoryRow, False, False)
            gStatusProgressbar.Visible = True
            DBPP.DeleteParentCat(NodeProps.ParentCategoryRow, Nothing, False, False)
            gStatusProgressbar.Visible = False
          End If
        End With
      Catch ex As Exception
        clsErrorHandling.HandleError(ex, "")
      Finally
        _ignoreFocus = False
      End Try
    End If
  End Sub
#End Region

#Region "Scroll-events"
  Private Sub clsPPDataTreeview_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DragLeave
    ' Leaving the control stops drag auto-scrolling and restores the highlighted node's white
    ' background.
    m_iScrollDir = 0
    TimerTVScroll.Enabled = False
    If _HighlightedNode IsNot Nothing Then _HighlightedNode.BackColor = Color.White
  End Sub
#End Region
#End Region
End Class
