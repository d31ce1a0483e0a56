' Saves, renames and reloads items in a picture list view whose items can stand for files on FTP
' or HTTP(S) servers, and hands anything else to the base list view. Item keys have the form
' "UserName@uri". SaveLVItem matches these keys against the collection of unsaved items, the undo
' list and the shown folder path. Saving an item that has an in-memory image replaces an existing
' target: the server file is first renamed to a backup, then the image is uploaded and an undo
' entry is recorded. A label edit renames the server file or folder. If that rename fails, an item
' that exists only as an unsaved image is renamed in memory instead.
Imports System.IO
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.clsFTPWebDav
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsColNameValue
Imports LibBrabeTro.clsColParams
Imports LibBrabeTro.clsctExtProcess
Imports LibBrabeTro.clsToolkit

Partial Public Class clsPictureFTPListview
    Inherits PictureListView.ucPictureListview


    ''' <summary>
    ''' Returns the target URI string when something was written, or "" when nothing was saved or
    ''' the dialog was cancelled. With blnPrompt the target comes from a save dialog. Without it the
    ''' target is the item's own name, placed under Path or the item's folder. Items that are not
    ''' FTPLVItem go to the base implementation.
    ''' </summary>
    Public Overrides Function SaveLVItem(ByRef LVItem As System.Windows.Forms.ListViewItem, _
                                                          Optional ByVal blnPrompt As Boolean = False,
                                                          Optional ByVal blnOverWrite As Boolean = False, _
                                                          Optional ByVal Index As Integer = -1, _
                                                          Optional ByVal Path As String = "",
                                                          Optional ByVal blnRemoveFromUnsaved As Boolean = False) As String

        If TypeOf LVItem Is FTPLVItem Then
            Dim LVFtpItem As FTPLVItem = LVItem
            Dim TargetFTPProps As FTPProps = Nothing
            Dim strFileName As String = ""
            Dim blnError As Boolean
            Dim bakpath As FTPProps = Nothing
            Dim blnMovedFile As Boolean
            Dim blnSaved As Boolean
            Dim FTPUril As Uri
            Dim PathUril As Uri
            Dim newpath As String()

            If Not String.IsNullOrEmpty(Path) Then
                newpath = Path.Split("@")
                Path = New FTPProps(New Uri(newpath(newpath.GetUpperBound(0))), "", "", Nothing, False, False, Nothing).GetDirectory()
            End If

            Dim strRet As String = ""
            Dim LVitemTagProps As LVItemProps = LVItem.Tag
            ' Without a prompt, an item with no image has nothing to save. With a prompt, saving
            ' goes on if there is an image or the source is a normal file; any other item returns
            ' "".
            If Not blnPrompt AndAlso LVitemTagProps.Img Is Nothing Then
                'no Image to save
                gStatus = "clsPictureFTPListview.SaveLVItem Exit Function" : Return strRet
            ElseIf LVitemTagProps.Img IsNot Nothing OrElse LVFtpItem.FTPProps.extFileInfo.FileType = ExtFileInfo.ExtFileType.Normal Then
                'We need to save this Image
            Else : gStatus = "clsPictureFTPListview.SaveLVItem Exit Function" : Return strRet
            End If

            gStatus = "clsPictureFTPListview.SaveLVItemStart Saving " & LVItem.Name
            ' With no Path given, the target folder defaults to the source item's own server
            ' folder.
            If String.IsNullOrEmpty(Path) Then
                Path = CreateNewURI(LVFtpItem.FTPProps.ServerUri, LVFtpItem.FTPProps.Folder).ToString
            End If
            ' The original back colour is kept so the Aqua highlight shown while the dialog is
            ' open can be undone afterwards.
            Dim backcoloro As Color = LVItem.BackColor
            If blnPrompt Then

' Reached again after an invalid address, a failed URI parse or a "No" to the overwrite question,
' so the user can pick another target.
retry:

                gStatus = "clsPictureFTPListview.SaveLVItem Init cdlg2"

                LVItem.EnsureVisible()
                LVItem.BackColor = Drawing.Color.Aqua

                gStatus = "clsPictureFTPListview.SaveLVItemShow File-Dialog "
                Using cdlg2 As New dlgFTPSave
                    With cdlg2
                        .txtFile.Text = IO.Path.GetFileName(LVItem.Name)
                        .txtFolder.Text = Path
                        Dim reti As DialogResult = .ShowDialog
                        If reti = DialogResult.OK Then
                            Try
                                ' The folder and file typed into the dialog are combined into one
                                ' URI. Only ftp, http and https schemes are accepted.
                                PathUril = New Uri(.txtFolder.Text)
                                FTPUril = CreateNewURI(PathUril, .txtFile.Text)
                                If FTPUril.Scheme <> Uri.UriSchemeFtp AndAlso _
                                        FTPUril.Scheme <> Uri.UriSchemeHttps AndAlso _
                                        FTPUril.Scheme <> Uri.UriSchemeHttp Then

                                    MsgBox(GetLang("WrongSchema", "Die eingegebenen Daten ergeben keine FTP-Adresse!"))
                                    strFileName = ""
                                    GoTo retry
                                End If
                                strFileName = FTPUril.ToString
                                ' The save target takes
                                ' credentials, passive mode and read-only from the source
                                ' item.
                                TargetFTPProps = New FTPProps(PathUril, IO.Path.GetFileName(strFileName), "", LVFtpItem.FTPProps.Credentials, LVFtpItem.FTPProps.Passive, LVFtpItem.FTPProps.ReadOnly, Nothing)
                            Catch ex As Exception
                                MsgBox(ex.Message)
                                strFileName = ""
                                GoTo retry
                            End Try
                        Else
                            ' Cancelling the dialog leaves strFileName empty, so nothing is
                            ' written further down.
                            strFileName = ""
                        End If
                    End With
                End Using
                LVItem.BackColor = backcoloro
            Else
                'from dropkontext
                strFileName = LVItem.Name
                PathUril = New Uri(Path)
                Dim newfile As String()
                newfile = strFileName.Split("@")
                FTPUril = New Uri(newfile(newfile.GetUpperBound(0)))


                If FTPUril.Scheme <> Uri.UriSchemeFtp AndAlso _
FTPUril.Scheme <> Uri.UriSchemeHttp AndAlso _
FTPUril.Scheme <> Uri.UriSchemeHttps Then

                    MsgBox(GetLang("WrongSchema", "Die eingegebenen Daten ergeben keine gültige Adresse!"))
                    strFileName = ""
                    GoTo retry
                End If

                strFileName = FTPUril.ToString
                TargetFTPProps = New FTPProps(PathUril, IO.Path.GetFileName(strFileName), "", LVFtpItem.FTPProps.Credentials, LVFtpItem.FTPProps.Passive, LVFtpItem.FTPProps.ReadOnly, Nothing)


            End If


            ' Path is still empty only if it started empty and the item's folder produced an empty
            ' URI; the target's directory is then used.
            If String.IsNullOrEmpty(Path) Then
                Path = TargetFTPProps.GetDirectory
            End If


            If strFileName <> "" Then
                Try
                    ' Checks whether the target file already exists on the server; that decides
                    ' between the overwrite path and the plain create or copy path.
                    If FileExists(TargetFTPProps, "") Then
                        gStatus = "clsPictureFTPListview.SaveLVItem File exists"
                        Dim reto As DialogResult
                        ' When blnOverWrite is set, no question is asked and reto stays
                        ' DialogResult.None (0). The ElseIf below then proceeds because of
                        ' blnOverWrite alone.
                        If Not blnOverWrite Then
                            reto = MessageBox.Show(String.Format(GetLang("FileExistsOverwrite", "Die Datei {0} existiert bereits! Überschreiben?", Me), strFileName), "File exists", _
                                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        End If

                        If reto = DialogResult.No Then
                            GoTo retry
                        ElseIf reto = DialogResult.Yes OrElse blnOverWrite Then


                            ' Before anything is overwritten, the existing server file is renamed
                            ' to a backup path. The backup is what the undo entry and the error
                            ' handler use to restore the old file.
                            bakpath = GetFTPBackPath(TargetFTPProps)

                            If LVitemTagProps.Img IsNot Nothing Then
                                RenameFile(TargetFTPProps, bakpath)
                                Try
                                    ' The thumbnail of the target is deleted so that it is rebuilt
                                    ' for the new content. Failures are ignored because a
                                    ' thumbnail may not exist.
                                    DeleteFile(GetThumbFileName(TargetFTPProps), TargetFTPProps.ServerUri, TargetFTPProps.Folder, TargetFTPProps.Credentials, TargetFTPProps.Passive)
                                Catch
                                End Try
                                gStatus = "clsPictureFTPListview.SaveLVItem clsGrafics.SaveImg"
                                UploadImage(LVitemTagProps.Img, TargetFTPProps)
                                TargetFTPProps.extFileInfo = FileExistsExt(TargetFTPProps)
                                blnSaved = True
                                strRet = strFileName
                                ' Unsaved entries are keyed "UserName@uri". Saving over such a key
                                ' clears the unsaved mark, resets the highlight and removes the
                                ' old list entry by that key.
                                If _colUnsavedItems.Contains(TargetFTPProps.Credentials.UserName & "@" & strFileName) Then
                                    gStatus = "clsPictureFTPListview.SaveLVItem Remove OldName From Unsaved " & strFileName
                                    _colUnsavedItems.Remove(TargetFTPProps.Credentials.UserName & "@" & strFileName)
                                    LVItem.BackColor = Drawing.Color.White
                                    RemoveByKey(TargetFTPProps.Credentials.UserName & "@" & strFileName)
                                Else : gStatus = "clsPictureFTPListview.SaveLVItemUnsavedItem " & strFileName & " not found!"
                                    gLog.WriteEntry(gStatus)
                                End If

                                ' A fresh list item is inserted only when the target folder,
                                ' prefixed with the user name, is the folder currently shown.
                                If TargetFTPProps.Credentials.UserName & "@" & Path = Me.path Then
                                    InsertLVItem(TargetFTPProps, False, True, True, Nothing, Nothing, False, True)
                                End If
                                AddToUndo(TargetFTPProps, bakpath, GetLang("Change", "Ändern"), clsUndo.EnumActionType.Change, LVItem, Path, , , LVitemTagProps.Img)
                                ' The in-memory image is dropped only if the item itself was saved
                                ' to its own key. Saving to a different target keeps the edited
                                ' image on the source item.
                                If LVItem.Name = TargetFTPProps.Credentials.UserName & "@" & strFileName Then
                                    LVitemTagProps.Img = Nothing
                                End If
                            ElseIf strFileName <> LVItem.Name Then 'file
                                RenameFile(TargetFTPProps, bakpath.File)
                                Try
                                    DeleteFile(GetThumbFileName(TargetFTPProps), TargetFTPProps.ServerUri, TargetFTPProps.Folder, TargetFTPProps.Credentials, TargetFTPProps.Passive)
                                Catch
                                End Try
                                gStatus = "clsPictureFTPListview.SaveLVItem Copy File " & strFileName
                                LibBrabeTro.clsFTPWebDav.Copy(LVFtpItem.FTPProps, TargetFTPProps, True)
                                blnSaved = True
                                AddToUndo(TargetFTPProps, bakpath, GetLang("Change", "Ändern"), clsUndo.EnumActionType.Copy, LVItem, Path)
                                strRet = strFileName

                                TargetFTPProps.extFileInfo = FileExistsExt(TargetFTPProps)
                                InsertLVItem(TargetFTPProps, False, True, True, Nothing, Nothing, False, True)
                            End If
                        End If
                    Else 'file not exists
                        ' The target does not exist yet. An item with an image is uploaded as a
                        ' new file; a plain file is copied.
                        If LVitemTagProps.Img IsNot Nothing Then
                            gStatus = "clsPictureFTPListview.SaveLVItem Only Image exists"
                            Dim tLVItemName As String = LVItem.Name
                            Dim LVItemName() As String = tLVItemName.Split("@")


                            ' If the source file name does not exist in the target folder, the
                            ' item is re-keyed to the new target and counted as not moved.
                            ' Otherwise blnMovedFile is set and the item keeps its name.
                            If Not FileExists(TargetFTPProps, IO.Path.GetFileName(LVItemName(LVItemName.GetUpperBound(0)))) Then
                                gStatus = "clsPictureFTPListview.SaveLVItem Change LVItem.Name: " & strFileName
                                LVItem.Name = TargetFTPProps.Credentials.UserName & "@" & strFileName
                                LVItem.Text = IO.Path.GetFileName(strFileName)
                                blnMovedFile = False

                            Else
                                blnMovedFile = True
                            End If


                            gStatus = "clsPictureFTPListview.SaveLVItem clsgrafics.saveImg: " & strFileName
                            Try
                                DeleteFile(GetThumbFileName(TargetFTPProps), TargetFTPProps.ServerUri, TargetFTPProps.Folder, TargetFTPProps.Credentials, TargetFTPProps.Passive)
                            Catch
                            End Try
                            UploadImage(LVitemTagProps.Img, TargetFTPProps)
                            TargetFTPProps.extFileInfo = FileExistsExt(TargetFTPProps)
                            blnSaved = True
                            ' The undo entry has no backup because nothing was overwritten. The
                            ' image is attached only when the item was re-keyed.
                            AddToUndo(TargetFTPProps, Nothing, GetLang("Create", "Erstellen"), clsUndo.EnumActionType.Create, LVItem, Path, , , _
                                      If(blnMovedFile, Nothing, LVitemTagProps.Img), tLVItemName)
                            strRet = strFileName

                            ' An image-only item must be in the unsaved collection. If it is
                            ' missing, the exception below is caught by the handler further down,
                            ' which shows the save error message.
                            If _colUnsavedItems.Contains(tLVItemName) Then
                                gStatus = "clsPictureFTPListview.SaveLVItem Remove OldName From Unsaved " & tLVItemName
                                ' Only a re-keyed item leaves the unsaved state. Its redo entry,
                                ' unsaved mark and image are cleared and the stale list entry is
                                ' removed.
                                If Not blnMovedFile Then
                                    RemoveFromRedo(_colUnsavedItems(tLVItemName))
                                    _colUnsavedItems.Remove(tLVItemName)
                                    LVitemTagProps.Img = Nothing
                                    RemoveByKey(strFileName)
                                End If
                            Else
                                Throw New ApplicationException("UnsavedItem " & tLVItemName & " not found!")
                            End If

                            If TargetFTPProps.Credentials.UserName & "@" & Path = Me.path Then
                                InsertLVItem(TargetFTPProps, False, True, True, Nothing, Nothing, False, True)
                            End If
                        Else 'only file
                            gStatus = "clsPictureFTPListview.SaveLVItem CopyFile LVitem.Name " & LVItem.Name & " FileName " & strFileName
                            Copy(LVFtpItem.FTPProps, TargetFTPProps, True, Nothing, False, False)
                            blnSaved = True
                            strRet = strFileName
                        End If
                    End If

                    ' Raised after every branch that finished without an exception, including the
                    ' case where a plain file matched its own name and nothing was copied.
                    MyBase.RaiseFileSaved(LVItem, strFileName)
                Catch ex As Exception
                    blnError = True
                    MsgBox(GetLang("ErrorSavingPictureex", "Fehler beim abspeichern der Datei ", Me) & strFileName & vbCrLf & ex.Message)
                    Try
                        ' The backup is restored only when the save failed after the original was
                        ' renamed away. If the last undo entry already refers to this file name,
                        ' the handler leaves the backup in place.
                        If Not blnSaved AndAlso bakpath IsNot Nothing AndAlso Not String.IsNullOrEmpty(bakpath.FullUri.ToString) Then
                            If Undo.Count > 0 AndAlso Undo(Undo.Count - 1).OrigPath <> strFileName Then

                            ElseIf Undo.Count = 0 Then

                            Else
                                Exit Try
                            End If

                            RenameFile(bakpath, IO.Path.GetFileName(strFileName))
                        End If
                    Catch ex2 As Exception
                        MsgBox(ex2.Message)
                    End Try
                End Try
            ElseIf blnRemoveFromUnsaved Then
                If colUnsavedItems.Contains(LVItem.Name) Then
                    colUnsavedItems.Remove(LVItem.Name)
                End If
            End If

            Return strRet
        Else : Return MyBase.SaveLVItem(LVItem, blnPrompt, blnOverWrite, Index, Path, blnRemoveFromUnsaved)
        End If
    End Function

    ''' <summary>
    ''' A non-empty language argument also changes the global language before both FTP context menus
    ''' and the base control are relabelled.
    ''' </summary>
    Public Overrides Sub Initlang(Optional ByVal Language As String = "")
        If Language <> "" Then ClsGlobal.Language = Language
        InitCmnu(CMnuPPFTPListview, Name)
        InitCmnu(cMnuInsert, Name)
        MyBase.Initlang(Language)
    End Sub

    Public Overrides Sub LoadListView(ByVal path As String, ByVal VirtualMode As Boolean, ByVal ShowSubFolders As Boolean)

        ' When the FTP context menu is active, the menu used before it is restored, and the file
        ' submenu items are rebuilt from it. This happens before a local folder is shown.
        If Me.ContextMenuStrip Is CMnuPPFTPListview AndAlso _lastContextMenu IsNot Nothing Then
            If __cmnuFile IsNot Nothing Then InitCMenu(__cmnuFile.DropDownItems, _lastContextMenu.Items)
            Me.ContextMenuStrip = _lastContextMenu
        End If
        ' Clearing the FTP properties and path makes the list view behave as a local view for the
        ' folder that is loaded next.
        _FTPProps = Nothing
        _Path = Nothing
        MyBase.LoadListView(path, VirtualMode, ShowSubFolders)
    End Sub

    ''' <summary>
    ''' Same reset as the folder overload, for a list built from an explicit file collection.
    ''' </summary>
    Public Overrides Sub LoadListView(ByVal ColFiles As System.Collections.Specialized.StringCollection)
        _FTPProps = Nothing
        _Path = Nothing
        If Me.ContextMenuStrip Is CMnuPPFTPListview AndAlso _lastContextMenu IsNot Nothing Then
            If __cmnuFile IsNot Nothing Then InitCMenu(__cmnuFile.DropDownItems, _lastContextMenu.Items)
            Me.ContextMenuStrip = _lastContextMenu
        End If
        MyBase.LoadListView(ColFiles)
    End Sub

    ''' <summary>
    ''' Draws the pictures of the items that are currently visible once scrolling stops. It does
    ''' nothing in virtual mode, during shutdown or sorting, when pictures load during scrolling, or
    ''' when the list is empty.
    ''' </summary>
    Public Overrides Sub OnScrollFinished(Optional ByVal ReFresh As Boolean = False)
        gStatus = "clsPictureFTPListview.OnScrollFinished Start"
        If _blnDontCallOnScrollFinished OrElse VirtualMode OrElse LoadPicsOnScroll OrElse Me.Items.Count < 1 OrElse gShutdown OrElse blnIsSorting Then gStatus = "clsPictureFTPListview.OnScrollFinished Exit" : Exit Sub
        If blnDontGetPicturesOnScroll Then Exit Sub
        Try
            Try

                If Me.Visible AndAlso Not isLoading Then
                    gStatus = "clsPictureFTPListview.OnScrollFinished Enumerating Items"
                    ' The progress bar counts every item, not just the visible ones, because the
                    ' loop below walks the whole list.
                    gStatusProgressbar.Minimum = 0
                    gStatusProgressbar.Maximum = Me.Items.Count
                    gStatusProgressbar.Value = 0
                    gStatusProgressbar.Visible = True
                    For Each lvItem As ListViewItem In Me.Items
                        If gShutdown Then Exit Sub
                        If lvItem Is Nothing OrElse lvItem.Index <= -1 Then Exit For
                        Try
                            ' Only items whose bounds intersect the client area are drawn, so
                            ' off-screen server files are not fetched.
                            If Me.ClientRectangle.IntersectsWith(lvItem.Bounds) Then

                                Scroll = -1
                                SetStatusLabel(GetLang("DrawItem", "Zeichne Bild ", Me) & lvItem.Name)
                                gStatus = "clsPictureFTPListview.OnScrollFinished Drawitem: " & lvItem.Name
                                DrawLVItem(lvItem, ReFresh)
                            End If
                        Catch ex As Exception
                            Try
                                gLog.WriteException(ex)
                            Catch
                            End Try
                            ' The first drawing failure is logged and stops the loop. Later
                            ' visible items stay undrawn until the next scroll.
                            Exit For
                        End Try
                        gStatusProgressbar.Value += 1
                    Next
                    gStatusProgressbar.Visible = False
                End If
            Catch ex As Exception
                HandleError(ex)
            End Try
        Finally
        End Try
        gStatus = "clsPictureFTPListview.OnScrollFinished Finished"
    End Sub

    ''' <summary>
    ''' Turns a finished label edit into a rename. A file item gets a new file name and a folder
    ''' item a new folder name. Any other edit is cancelled, or handed to the base class for non-FTP
    ''' items.
    ''' </summary>
    Public Overrides Sub ucPictureListview_AfterLabelEdit(ByVal sender As Object, ByVal e As LabelEditEventArgs)
        If e Is Nothing Then Exit Sub

        Dim st As String = e.Label

        ' An empty label or an edit with no item index is cancelled, so a server object is never
        ' renamed to an empty name.
        If String.IsNullOrEmpty(st) OrElse e.Item = -1 Then
            e.CancelEdit = True
            Exit Sub
        End If
        _SelLVItem = Me.Items(e.Item)

        If _SelLVItem IsNot Nothing AndAlso TypeOf _SelLVItem Is FTPLVItem Then
            Dim selitem As FTPLVItem = DirectCast(_SelLVItem, FTPLVItem)
            ' The new name goes into the value returned by Clone. selitem.FTPProps still describes
            ' the old name for RenameFile and for the old key.
            Dim NewFTPProps As FTPProps = selitem.FTPProps.Clone

            If Not String.IsNullOrEmpty(NewFTPProps.File) Then
                NewFTPProps.File = st
            ElseIf Not String.IsNullOrEmpty(NewFTPProps.Folder) Then
                NewFTPProps.Folder = st
            Else
                e.CancelEdit = True
                Exit Sub
            End If

            Try
                ' The rename runs on the server first. The undo entry, list update and tree update
                ' follow only if it succeeds.
                RenameFile(selitem.FTPProps, NewFTPProps)
                RemoveFromRedo(_SelLVItem)
                AddToUndo(selitem.FTPProps.Clone, NewFTPProps, GetLang("Rename", "umbenennen"), clsUndo.EnumActionType.Rename, SelLVItem, SelImagePath)
                ' The list item and the tree node are looked up by their old key, before selitem changes.
                Dim OldKey As String = selitem.FTPProps.Credentials.UserName & "@" & selitem.FTPProps.FullUri.ToString
                UpdateLVItem(NewFTPProps, OldKey, , False)
                If Not String.IsNullOrEmpty(NewFTPProps.File) Then
                    'Is File
                    selitem.FTPProps.File = st
                Else
                    ' A folder's tree node is keyed by its URI, so it is removed under the old key
                    ' and inserted again with the new folder name.
                    tvFTP.RemoveNodeByKey(OldKey)
                    selitem.FTPProps.Folder = st
                    tvFTP.InsertFTPDir(selitem.FTPProps, True)
                End If

            Catch ex As Exception
                ' If the server rename fails but the item is an unsaved image, the rename happens
                ' only in memory. The unsaved entry, undo entry, key, text, tag path and tooltip
                ' all move to the new name.
                If colUnsavedItems.Contains(selitem.FTPProps.Credentials.UserName & "@" & selitem.FTPProps.FullUri.ToString) Then
                    colUnsavedItems(selitem.FTPProps.Credentials.UserName & "@" & selitem.FTPProps.FullUri.ToString).FileName = NewFTPProps.FullUri.ToString

                    AddToUndo(selitem.FTPProps.FullUri.ToString, NewFTPProps.FullUri.ToString, GetLang("Rename", "Umbenennen", Me), clsUndo.EnumActionType.Rename, _SelLVItem, _SelImagePath)
                    RemoveFromRedo(_SelLVItem)
                    _SelLVItem.Name = NewFTPProps.Credentials.UserName & "@" & NewFTPProps.FullUri.ToString
                    _SelLVItem.Text = e.Label

                    CType(_SelLVItem.Tag, LVItemProps).Path = _SelLVItem.Name
                    SetLVToolTipText(_SelLVItem)
                    If e.Label <> st Then e.CancelEdit = True
                    selitem.FTPProps = NewFTPProps
                    Exit Sub
                End If
                ' Any other failure cancels the edit, so the label keeps its old text, and the
                ' error is reported.
                e.CancelEdit = True
                HandleError(ex, "clsPictureFTPListview.ucPictureListview_AfterLabelEdit")
            End Try
        Else
            MyBase.ucPictureListview_AfterLabelEdit(sender, e)
        End If
    End Sub

End Class
