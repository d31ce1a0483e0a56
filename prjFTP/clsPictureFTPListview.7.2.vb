' Shows FTP folder contents as a picture list view and handles its edit menu: copy and cut put the
' selected FTP items on the clipboard as one collection and any other items' names as a file drop
' list, while paste reads the clipboard back and copies, moves or uploads into the folder held in
' _FTPProps. Cut or copy is recorded in blnCut, _colCopy, CopyFileList and cutFileList, so a later
' paste can fall back to them when the clipboard yields nothing usable. Uploads recurse through
' local directories, and GetInsertPathFTP picks a free remote name whenever a target already
' exists. Opening the context menu enables Paste from the clipboard formats and the other commands
' from the selected item.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Net
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsFTPWebDav
Imports LibBrabeTro
Imports System.IO
Imports LibBrabeTro.clsUndo
Imports System.Drawing.Imaging
Partial Public Class clsPictureFTPListview
    Inherits PictureListView.ucPictureListview

    ''' <summary>
    ''' Probes one pixel at a time from pt along a single row or column toward the client edge and
    ''' returns the first item GetItemAt hits, e.g. Left from X=50 tries 50, 49, 48 and so on down
    ''' to ClientRectangle.Left; an empty list or no hit returns Nothing.
    ''' </summary>
    Protected Overridable Function FindNearestItem(ByVal dir As SearchDirectionHint, ByVal pt As Point) As ListViewItem
        Dim foundItem As ListViewItem = Nothing
        If Me.Items.Count > 0 Then
            Dim x As Integer = 1
            Dim y As Integer = 1
            Dim nowDim As Integer
            ' Switch on the dircetion hint.
            Select Case dir
                Case SearchDirectionHint.Left
                    ' With a step of -1 a start point already past the edge makes the loop run
                    ' zero times, so nothing is probed.
                    For nowDim = pt.X To Me.ClientRectangle.Left Step -x
                        foundItem = Me.GetItemAt(nowDim, pt.Y)
                        If foundItem IsNot Nothing Then
                            Return foundItem
                        End If
                    Next
                Case SearchDirectionHint.Right
                    For nowDim = pt.X To Me.ClientRectangle.Right Step x
                        foundItem = Me.GetItemAt(nowDim, pt.Y)
                        If foundItem IsNot Nothing Then
                            Return foundItem
                        End If
                    Next
                Case SearchDirectionHint.Up
                    For nowDim = pt.Y To Me.ClientRectangle.Top Step -y
                        foundItem = Me.GetItemAt(pt.X, nowDim)
                        If foundItem IsNot Nothing Then
                            Return foundItem
                        End If
                    Next
                Case SearchDirectionHint.Down
                    For nowDim = pt.Y To Me.ClientRectangle.Bottom Step y
                        foundItem = Me.GetItemAt(pt.X, nowDim)
                        If foundItem IsNot Nothing Then
                            Return foundItem
                        End If
                    Next
            End Select
        End If
        ' Reached only when no probe hit an item, or the hint is none of the four handled
        ' directions, so the value is Nothing.
        Return foundItem
    End Function

    ''' <summary>
    ''' InitCMenu is given the previously selected context menu's items before SelectedContextMenu
    ''' is switched to this control's menu, so the order of these two steps matters.
    ''' </summary>
    Private Sub clsPictureDataListview_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Enter
        If Not _EditMenu Is Nothing Then
            If Not SelectedContextMenu Is Nothing Then
                InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
            End If
            SelectedContextMenu = Me.ContextMenuStrip
        End If
    End Sub

    ''' <summary>
    ''' The Delete key runs the same handler as the Delete menu command, but only while the FTP
    ''' context menu is attached.
    ''' </summary>
    Private Sub clsPictureDataListview_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If Me.ContextMenuStrip Is CMnuPPFTPListview Then
            If e.KeyCode = Keys.Delete Then
                cMnuDelete_Click(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' One handler serves both Copy and Cut; the sender decides cut. FTPLVItem selections go into
    ''' the custom collection, while every other selected item contributes its Name to a string list
    ''' used as the file drop list.
    ''' </summary>
    Private Sub CMnuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMnuCopy.Click, CMnuCut.Click
        gStatus = "clsPictureFTPListview.CmnuCopy_Click Start"
        Dim lCol As New clsColFTPLVItems
        Dim LCol2 As New System.Collections.Specialized.StringCollection
        lCol.blnCut = (sender Is CMnuCut)

        ' In virtual mode the selection is read from ColSelected instead of SelectedItems.
        If VirtualMode Then
            For Each lvi In ColSelected
                If TypeOf (lvi) Is FTPLVItem Then
                    lCol.Add(DirectCast(lvi, FTPLVItem))
                Else
                    LCol2.Add(lvi.Name)
                End If
            Next
            ' The count in the status text covers all selected items, FTP and non-FTP alike.
            gStatus = CStr(ColSelected.Count) & " Items copied"
        Else
            For Each lvIX As ListViewItem In SelectedItems
                If TypeOf (lvIX) Is FTPLVItem Then
                    lCol.Add(DirectCast(lvIX, FTPLVItem))
                Else
                    LCol2.Add(lvIX.Name)
                End If
            Next
            gStatus = CStr(SelectedItems.Count) & " Items copied"
        End If
        If LCol2.Count > 0 Then
            ' A failure to set the file drop list is reported; the lists below still record the
            ' paths.
            Try
                System.Windows.Forms.Clipboard.SetFileDropList(LCol2)
            Catch ex As System.Exception
                MsgBox(ex.Message)
            End Try
        End If
            ' _colCopy keeps the collection in memory so CMnuPaste_Click can fall back to it when
            ' the clipboard returns Nothing; an empty collection clears it.
            If lCol.Count > 0 Then

                Clipboard.SetDataObject(lCol)
                _colCopy = lCol
            Else
                _colCopy = Nothing
            End If
            ' Only one of cutFileList and CopyFileList holds the new path list; the other is
            ' cleared, and blnCut records which mode applies.
            If lCol.blnCut Then
                If CopyFileList IsNot Nothing Then CopyFileList.Clear()

                cutFileList = LCol2

                blnCut = True
            Else
                If cutFileList IsNot Nothing Then cutFileList.Clear()

                CopyFileList = LCol2
                blnCut = False
            End If
    End Sub

    ''' <summary>
    ''' Clipboard formats are checked in order: the FTP item collection, then a folder's FTPProps,
    ''' then neither; a file drop list and finally a bitmap are handled afterwards. res tracks
    ''' whether anything was pasted so the bitmap step runs only as a last resort.
    ''' </summary>
    Friend Sub CMnuPaste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CMnuPaste.Click
        Dim res As Boolean
        Dim lCol As clsColFTPLVItems
        Dim copiedProps As FTPProps
        If System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(GetType(clsColFTPLVItems)) Then
            lCol = CType(System.Windows.Forms.Clipboard.GetDataObject.GetData(GetType(clsColFTPLVItems)), clsColFTPLVItems)

            If lCol Is Nothing Then
                gStatus = "clsPictureFTPListview.CMnuPaste_Click Clipboard empty!"
                ' A collection format whose data reads back as Nothing falls back to the in-memory
                ' copy.
                lCol = _colCopy

            End If
        ElseIf System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(GetType(FTPProps)) Then
            ' A folder's FTPProps is moved when the tree view marked it as cut, otherwise copied;
            ' the tree view's cut flag is then cleared, so pasting the same folder again copies
            ' it.
            copiedProps = CType(System.Windows.Forms.Clipboard.GetDataObject.GetData(GetType(FTPProps)), FTPProps)
            If copiedProps Is Nothing Then
                copiedProps = tvFTP.CopiedFTPProps
            End If
            If Not copiedProps Is Nothing Then
                If tvFTP.blnCut Then
                    MoveDir(copiedProps, _FTPProps, True, Nothing, False, False)
                    tvFTP.blnCut = False
                Else
                    CopyDir(copiedProps, _FTPProps, True, Nothing, False, False)
                End If
            End If
            ' Clearing lCol keeps the item loop below from running after a folder paste.
            lCol = Nothing
        Else
            gStatus = "clsPictureFTPListview.CMnuPaste_Click Clipboard does not contain data Object!"
            ' With no recognised format, the collection from the last copy or cut in this control
            ' is still pasted.
            lCol = _colCopy
        End If

        ' Items from the collection are processed only when the clipboard holds no file drop list.
        If Not System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop, True) Then
            'Data is FTFTPLVItem
            If Not lCol Is Nothing Then
                Try
                    For Each li In lCol
                        ' Each item's source folder URI is compared with the current folder; a
                        ' match shows a message and ends the whole loop, so later items are not
                        ' pasted either.
                        Dim folderUri As Uri = clsFTPWebDav.CreateNewURI(li.FTPProps.ServerUri, "/" & li.FTPProps.Folder)
                        If folderUri <> _FTPProps.FullUri Then
                            Try
                                If lCol.blnCut Then
                                    Move(li.FTPProps, _FTPProps, True, Nothing, False, False)
                                Else
                                    [Copy](li.FTPProps, _FTPProps, True, Nothing, False, False)
                                End If
                            Catch ex As WebException
                                ' When Move or Copy raises a WebException and the item's tag
                                ' carries an image, that image is inserted as a new item in the
                                ' current folder under the original file name, and the paste
                                ' counts as done.
                                Dim ifo As LVItemProps = DirectCast(li.Tag, LVItemProps)
                                If ifo.Img IsNot Nothing Then
                                    InsertLVItem(ifo.Img, New FTPProps(Me._FTPProps.ServerUri, li.FTPProps.File, Me._FTPProps.Folder, Me._FTPProps.Credentials, Me._FTPProps.Passive, Me._FTPProps.ReadOnly, Nothing), False, True, False, Nothing, Nothing, Nothing, False)
                                    res = True
                                End If
                            End Try
                        Else
                            MsgBox(ClsGlobal.GetLang("CantPasteFTPLVItemInSAMEFolder", "Die Daten können nicht nochmals in denselben Ordner eingefügt werden!", Me), , Nothing)
                            Exit For
                        End If
                    Next
                    ' The view is refreshed once after all items have been processed.
                    OnScrollFinished(False)
                Catch ex As System.Exception
                    MsgBox(ex.Message)
                    res = False
                Finally
                End Try
            End If
        End If

        ' Every path in the dropped list is uploaded into the current folder, with directories
        ' uploaded recursively.
        If System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) Then
            'Data was a file 
            Dim fileList As System.Collections.Specialized.StringCollection = System.Windows.Forms.Clipboard.GetFileDropList
            Dim isCutStringCollection As Boolean = blnCut AndAlso StringCollectionEquals(fileList, cutFileList)

            If fileList.Count > 0 Then
                Try
                    Dim file As String

                    Dim enumerator As System.Collections.Specialized.StringEnumerator = fileList.GetEnumerator()

                    While enumerator.MoveNext()
                        file = enumerator.Current
                        ' Maximum is reset when the count differs or Value has reached it, and
                        ' that also restarts Value at 0.
                        If gStatusProgressbar.Maximum <> fileList.Count OrElse gStatusProgressbar.Value >= fileList.Count Then
                            gStatusProgressbar.Maximum = fileList.Count
                            gStatusProgressbar.Value = 0
                        End If
                        gStatusProgressbar.Visible = True
                        ' For three files Maximum becomes 3 and Value runs 0 to 1, 2, 3; a later
                        ' paste of the same three resets it because Value has already reached 3.
                        gStatusProgressbar.Value += 1
                        ' A path matching RegExBak is skipped but still advances the progress bar
                        ' and still counts as pasted.
                        If Not RegExBak.IsMatch(file) Then
                            UploadFile(file, _FTPProps, True, False)
                        End If
                        res = True
                    End While
                    OnScrollFinished(False)
                    gStatusProgressbar.Visible = False
                Catch ex As System.Exception
                    MsgBox(ex.Message)
                    res = False
                End Try
            End If

        ElseIf Not res Then
            'try to paste bitmap
            If Clipboard.GetDataObject.GetDataPresent(DataFormats.Bitmap, True) Then
                path = path
                CopyMove = enumCopyMove.undefined
                Dim img As Image = DirectCast(Clipboard.GetDataObject.GetData(DataFormats.Bitmap, True), Bitmap)
                If Not img Is Nothing Then
                    If img.Width > 0 AndAlso img.Height > 0 Then
                        ' A clone is used so the current folder's _FTPProps is not changed when
                        ' the file name is set.
                        Dim FTPProps1 As FTPProps = _FTPProps.Clone

                        ' The name is built from PasteImage.jpg without the copy wording and with
                        ' a three-digit counter, e.g. PasteImage000.jpg, then PasteImage001.jpg if
                        ' that name is taken.
                        FTPProps1.File = GetInsertPathFTP(FTPProps, "PasteImage.jpg", False, True)
                        InsertLVItem(img, FTPProps1, False, True, False, Nothing, Nothing, Nothing, False)
                        OnScrollFinished(False)
                        res = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records which insert option was picked in _cmnuInsertRes; any other sender yields undefined.
    ''' </summary>
    Private Sub cmnuInsert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuInsertBefore.Click, cmnuInsertAfter.Click, cmnuInsertCancel.Click
        If sender Is cmnuInsertAfter Then
            _cmnuInsertRes = EnumcMnuInsert.after
        ElseIf sender Is cmnuInsertBefore Then
            _cmnuInsertRes = EnumcMnuInsert.before
        ElseIf sender Is cmnuInsertCancel Then
            _cmnuInsertRes = EnumcMnuInsert.cancel
        Else
            _cmnuInsertRes = EnumcMnuInsert.undefined
        End If
    End Sub

    ''' <summary>
    ''' Each selected FTP item is refreshed through UpdateLVItem, then the view is redrawn once.
    ''' </summary>
    Private Sub cmnuUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuUpdate.Click
        gStatus = "clsPictureFTPListview.cmnuUpdateClick Start"
        If VirtualMode Then
            For Each lvi In ColSelected
                If TypeOf (lvi) Is FTPLVItem Then
                    UpdateLVItem(DirectCast(lvi, FTPLVItem).FTPProps, "", False, False)
                End If
            Next
        Else
            For Each lvIX As ListViewItem In SelectedItems
                If TypeOf (lvIX) Is FTPLVItem Then
                    UpdateLVItem(DirectCast(lvIX, FTPLVItem).FTPProps, "", False, False)
                End If
            Next
        End If
        OnScrollFinished(False)
    End Sub

    ''' <summary>
    ''' Works on a clone so the caller's props are untouched, and tries counters from 0 upward until
    ''' the candidate's full URI is neither an item key nor in _colUnsavedItems and FileExists
    ''' reports no remote file. There is no upper bound on the counter. Only the file name is
    ''' returned.
    ''' </summary>
    Public Function GetInsertPathFTP(ByVal FTPProps As FTPProps, ByVal FileName As String, Optional AddCopy As Boolean = True, Optional AddNumber As Boolean = True) As String
        FTPProps = FTPProps.Clone
        Dim i As Integer
        Do
            If AddCopy Then
                ' The copy form passes the counter and the whole original name to the localized
                ' format, starting with counter 0.
                FTPProps.File = String.Format(GetLang("CopyOf", "Kopie {0} von {1}", "general"), i, FileName)
            Else
                ' For photo.jpg with AddNumber the candidates are photo000.jpg, photo001.jpg and
                ' so on; without it they are photo.jpg, photo0.jpg, photo1.jpg.
                FTPProps.File = System.IO.Path.GetFileNameWithoutExtension(FileName) & If(AddNumber, i.ToString("000"), If(i = 0, "", CStr(i - 1))) & System.IO.Path.GetExtension(FileName)
            End If
            ' The counter is advanced before the test, so a taken name makes the next pass use the
            ' next number.
            i += 1
            If Not Items.ContainsKey(FTPProps.FullUri.ToString) AndAlso Not _colUnsavedItems.Contains(FTPProps.FullUri.ToString) AndAlso Not FileExists(FTPProps, "") Then Exit Do
        Loop
        Return FTPProps.File
    End Function

    ''' <summary>
    ''' The remote name comes from the local file name, so ftpProps.File is ignored.
    ''' </summary>
    Public Function UploadFile(ByVal FileName As String, ByVal ftpProps As FTPProps, Optional recursive As Boolean = True, Optional InternalRecurse As Boolean = False) As Boolean
        Return UploadFile(FileName, ftpProps.ServerUri, ftpProps.Folder, ftpProps.Credentials, ftpProps.Passive, recursive, InternalRecurse)
    End Function
    ''' <summary>
    ''' Handles three cases: an existing local file is uploaded, an existing local directory is
    ''' created remotely and filled recursively, and any other name is looked up as a list item key
    ''' whose image is inserted.
    ''' </summary>
    Public Function UploadFile(ByVal FileName As String, ByVal ServerURI As Uri, ByVal Folder As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean, Optional recursive As Boolean = True, Optional InternalRecurse As Boolean = False) As Boolean
        gStatus = "clsPictureFTPListview.UploadFile Start"
        Dim FTPProps1 As FTPProps
        Dim RemFile As String = System.IO.Path.GetFileName(FileName)
        FTPProps1 = New FTPProps(ServerURI, RemFile, Folder, Credentials, Passive, False, Nothing)
        Try
            Me.Cursor = Cursors.WaitCursor
            ' An existing remote file leads to a copy-of name chosen by GetInsertPathFTP.
            If FileExists(FTPProps1, RemFile) Then RemFile = GetInsertPathFTP(FTPProps1, RemFile, True, True)
            FTPProps1.File = RemFile

            If System.IO.File.Exists(FileName) Then
                SetStatusLabel(GetLang("Uploading", "Lade hoch", "general") & " " & FileName)
                ' Only this branch sets the result, so the directory and item cases return False.
                UploadFile = clsFTPWebDav.UploadFile(FileName, FTPProps1, False, RemFile, False)
                FTPProps1.extFileInfo = FileExistsExt(FTPProps1, "")
                ' Nested calls pass InternalRecurse as True, so only the top-level call adds a
                ' list item and an undo entry.
                If Not InternalRecurse Then
                    InsertLVItem(FTPProps1, False, True, False, Nothing, Nothing, False, False)
                    AddToUndo(FTPProps1, Nothing, GetLang("Create", "Erstellen", "general"), EnumActionType.FTPInsert, SelLVItem, SelImagePath, Nothing, False, Nothing, "")
                End If
            ElseIf System.IO.Directory.Exists(FileName) Then
                SetStatusLabel(GetLang("CreateDir", "Erstelle Verzeichnis", "general") & " " & FileName)
                ' The new directory is created under Folder; afterwards FTPProps1 points at it,
                ' with the parent URI as ServerUri and the directory name as Folder, and it
                ' becomes the target for all children.
                ServerURI = CreateNewURI(ServerURI, "/" & Folder)

                MakeDir(ServerURI, RemFile, Credentials, Passive)
                FTPProps1.ServerUri = ServerURI
                FTPProps1.Folder = RemFile
                FTPProps1.File = ""
                FTPProps1.extFileInfo = FileExistsExt(FTPProps1, "")
                If recursive Then
                    Dim subD As Integer
                    Dim diFiles As String() = System.IO.Directory.GetFiles(FileName)
                    If diFiles.Length > 0 Then
                        gStatusProgressbar.Value = 0
                        gStatusProgressbar.Visible = True
                        subD = 0
                    End If
                    ' The progress bar tracks files at this level, but a nested call resets it and
                    ' hides it when it returns.
                    For Each di_File In diFiles
                        subD += 1

                        gStatusProgressbar.Maximum = diFiles.Length

                        gStatusProgressbar.Value = subD
                        If Not RegExBak.IsMatch(di_File) Then
                            UploadFile(di_File, FTPProps1, recursive, True)
                        End If
                    Next

                    ' Upload subdirectories recursively.
                    Dim diDirectories As String() = System.IO.Directory.GetDirectories(FileName)
                    If diDirectories.Length > 0 Then
                        gStatusProgressbar.Value = 0
                        gStatusProgressbar.Visible = True
                        subD = 0
                    End If
                    ' Subdirectories are processed after the files, each through a nested call
                    ' that creates and fills it.
                    For Each di_Directory In diDirectories
                        gStatusProgressbar.Maximum = diDirectories.Length
                        subD += 1
                        gStatusProgressbar.Value = subD
                        UploadFile(di_Directory, FTPProps1, recursive, True)
                    Next
                End If
                If Not InternalRecurse Then
                    InsertLVItem(FTPProps1, False, True, True, Nothing, Nothing, False, False)
                    ' The tree view also gets the new directory, so both views show it.
                    tvFTP.InsertFTPDir(FTPProps1)
                    AddToUndo(FTPProps1, Nothing, GetLang("Create", "Erstellen", "general"), EnumActionType.FTPInsert, SelLVItem, SelImagePath, Nothing, False, Nothing, "")
                End If
            Else
                ' Neither a file nor a directory: the name is treated as a list item key, and an
                ' item whose tag holds an image of positive size is inserted into the target
                ' folder under a free numbered name, without any upload.
                Dim lvi As ListViewItem = Items(FileName)
                Dim props As LVItemProps = If(lvi Is Nothing, Nothing, TryCast(lvi.Tag, LVItemProps))
                If Not props Is Nothing Then
                    If Not props.Img Is Nothing Then
                        Dim img As Image = props.Img
                        If Not img Is Nothing Then
                            If img.Width > 0 AndAlso img.Height > 0 Then
                                Dim FTPProps2 As FTPProps = FTPProps1.Clone

                                FTPProps2.File = GetInsertPathFTP(FTPProps1, FileName, False, True)
                                InsertLVItem(img, FTPProps2, False, True, False, Nothing, Nothing, Nothing, False)

                                OnScrollFinished(False)
                            End If
                        End If
                    End If
                End If
            End If
        Finally
            ' Runs even when an upload throws, restoring the cursor and hiding the progress bar.
            Me.Cursor = Cursors.Default
            gStatusProgressbar.Visible = False
        End Try

    End Function

    Private Sub CMnuPPFTPListview_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CMnuPPFTPListview.Opening
        gStatus = "clsPictureFTPListview.CmnuPPDataListview_Opening Start"
        If Not _EditMenu Is Nothing Then
            If Not SelectedContextMenu Is Nothing Then
                gStatus = "clsPictureFTPListview.CmnuPPDataListview_Opening InitCMenu"
                InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
            End If
            SelectedContextMenu = CMnuPPFTPListview
        End If

        gStatus = "clsPictureFTPListview.CmnuPPDataListview_Opening EnableMenus Paste"
        Try
            ' AndAlso binds tighter than OrElse, so the Nothing check guards only the first format
            ' test; any exception from these tests goes to the Catch, which disables Paste. The
            ' FTPProps test checks the format by the type's name string.
            If System.Windows.Forms.Clipboard.GetDataObject IsNot Nothing AndAlso _
                System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(GetType(clsColFTPLVItems)) OrElse _
                    System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) OrElse _
                        System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(GetType(FTPProps).ToString, True) OrElse _
                            Clipboard.ContainsImage Then

                CMnuPaste.Enabled = True
            Else
                CMnuPaste.Enabled = False
            End If
        Catch ex As Exception
            ' A failure while logging is swallowed so that Paste is still disabled.
            Try
                gLog.WriteException(ex)
            Catch
            End Try
            CMnuPaste.Enabled = False
        End Try
        gStatus = "clsPictureFTPListview.CmnuPPDataListview_Opening EnableMenus Other"
        ' These commands follow only whether the focused _SelLVItem is an FTPLVItem, not how many
        ' items are selected.
        If _SelLVItem Is Nothing OrElse Not TypeOf _SelLVItem Is FTPLVItem Then
            CMnuCut.Enabled = False
            CMnuCopy.Enabled = False
            cMnuDelete.Enabled = False
            cmnuProperties.Enabled = False
            cmnuUpdate.Enabled = False
        Else
            CMnuCut.Enabled = True
            CMnuCopy.Enabled = True
            cMnuDelete.Enabled = True
            cmnuProperties.Enabled = True
            cmnuUpdate.Enabled = True
        End If
    End Sub

    Private Sub cmnuNewFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuNewFolder.Click
        ' Creating a folder is left to the tree view's own handler.
        tvFTP.CMnuAddFolder_Click(sender, e)
    End Sub

    Private Sub cmnuProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuProperties.Click
        ' Shows the item's full URI; in debug mode it also shows the name of its remote file type,
        ' and any error from that lookup is displayed instead.
        If SelLVItem IsNot Nothing AndAlso TypeOf SelLVItem Is FTPLVItem Then
            MsgBox(DirectCast(SelLVItem, FTPLVItem).FTPProps.FullUri.ToString)
            If gDebug Then
                Try
                    MsgBox([Enum].GetName(GetType(clsFTPWebDav.ExtFileInfo.ExtFileType), DirectCast(SelLVItem, FTPLVItem).FTPProps.extFileInfo.FileType))
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
        End If
    End Sub

End Class
