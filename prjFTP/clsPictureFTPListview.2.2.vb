' Saving, loading, scrolling and label editing are overridden for list items of type FTPLVItem,
' which work against a server through clsFTPWebDav; any other item goes to the base class.
' SaveLVItem first works out a target folder and file URI, either from a dialog or from the item
' name. It then checks whether the target exists and moves an existing file to a backup path
' before it uploads the in-memory image or copies the remote file. After that it records undo
' entries and updates the unsaved-item collection and the list entries. Both LoadListView
' overloads put the previous context menu back and clear _FTPProps and _Path before the base
' loads. AfterLabelEdit renames on the server first, then keeps undo/redo, the list item and tvFTP
' in step, and renames unsaved items locally when the server rename fails.
Imports LibBrabeTro

Partial Public Class clsPictureFTPListview
    Inherits PictureListView.ucPictureListview

    ''' <summary>
    ''' Returns FileRenamedTo, which is set only once an upload or copy has run, so an early exit, a
    ''' cancelled dialog or a failure before that step returns an empty string.
    ''' </summary>
    Public Overrides Function SaveLVItem(ByRef LVItem As ListViewItem, Optional ByVal blnPrompt As Boolean = False, Optional ByVal blnOverWrite As Boolean = False, Optional ByVal Index As Integer = -1, Optional ByVal Path As String = "", Optional ByVal blnRemoveFromUnsaved As Boolean = False) As String
        ' Only FTPLVItem instances take this path; every other item is passed unchanged to the
        ' base implementation at the end.
        If TypeOf (LVItem) Is FTPLVItem Then
            Dim blnsaved As Boolean
            Dim blnDeleted As Boolean
            Dim NewFTPProps As clsFTPWebDav.FTPProps = Nothing
            Dim NewName As String
            Dim DialogResult As DialogResult
            Dim FileNameNew As Uri
            Dim PathNew As Uri
            Dim FileExistsProps As clsFTPWebDav.FTPProps
            Dim FileRenamedTo As String
            Dim LVItemProps As LVItemProps


            NewName = ""
            FileNameNew = Nothing
            PathNew = Nothing
            FileExistsProps = Nothing
            ' A given path is replaced by the GetDirectory result of a temporary FTPProps built
            ' from it with no file name or credentials, so callers may pass a file URI as well as
            ' a folder URI.
            If String.IsNullOrEmpty(Path) = False Then Path = (New clsFTPWebDav.FTPProps(New Uri(Path), "", "", Nothing, False, False, Nothing)).GetDirectory
            FileRenamedTo = ""
            LVItemProps = LVItem.Tag
            ' Nothing is saved when there is no prompt and no in-memory image, or when there is no
            ' image and the item is not a plain file. Prompting on a file without an image is
            ' therefore allowed, and it ends up copying the remote file to the chosen location.
            If (blnPrompt = False AndAlso LVItemProps.Img Is Nothing) OrElse (LVItemProps.Img Is Nothing AndAlso CType(LVItem, FTPLVItem).FTPProps.extFileInfo.FileType <> clsFTPWebDav.ExtFileInfo.ExtFileType.file) Then
                gStatus = "clsPictureFTPListview.SaveLVItem Exit Function"
                Return FileRenamedTo
            End If

            gStatus = "clsPictureFTPListview.SaveLVItemStart Saving " & LVItem.Name


            ' Without a path, the target folder defaults to the item's own server URI combined
            ' with its folder.
            If String.IsNullOrEmpty(Path) = True Then Path = clsFTPWebDav.CreateNewURI(CType(LVItem, FTPLVItem).FTPProps.ServerUri, CType(LVItem, FTPLVItem).FTPProps.Folder).ToString

            If blnPrompt = True Then
                Dim OldSelLVItemBackColor As Color
' Retry point, reached by GoTo after a bad scheme, a URI parse error or a declined overwrite; each
' pass shows the dialog again.
Ask_new_Filename:

                ' The original colour is read before the Aqua highlight and restored before every
                ' GoTo, so a retry does not capture the highlight as the original.
                OldSelLVItemBackColor = LVItem.BackColor
                gStatus = "clsPictureFTPListview.SaveLVItem Init cdlg2"

                LVItem.EnsureVisible()
                LVItem.BackColor = Color.Aqua

                gStatus = "clsPictureFTPListview.SaveLVItemShow File-Dialog "
                Using dlg As New dlgFTPSave
                    With dlg
                        .txtFile.Text = IO.Path.GetFileName(LVItem.Name)
                        .txtFolder.Text = Path
                        DialogResult = .ShowDialog
                        If DialogResult = Windows.Forms.DialogResult.OK Then
                            Try
                                PathNew = New Uri(.txtFolder.Text)
                                FileNameNew = clsFTPWebDav.CreateNewURI(PathNew, .txtFile.Text)
                                ' Only ftp, http and https schemes are accepted; anything else
                                ' shows a message and asks again.
                                If FileNameNew.Scheme <> System.Uri.UriSchemeFtp AndAlso FileNameNew.Scheme <> System.Uri.UriSchemeHttps AndAlso FileNameNew.Scheme <> System.Uri.UriSchemeHttp Then
                                    MsgBox(GetLang("WrongSchema", "Die eingegebenen Daten ergeben keine FTP-Adresse!", "general"))
                                    NewName = ""
                                    LVItem.BackColor = OldSelLVItemBackColor
                                    GoTo Ask_new_Filename
                                End If
                                NewName = FileNameNew.ToString
                                ' Only the folder and file name come from the dialog; credentials,
                                ' passive mode and the read-only flag are taken over from the
                                ' source item.
                                NewFTPProps = New clsFTPWebDav.FTPProps(PathNew, IO.Path.GetFileName(NewName), "", CType(LVItem, FTPLVItem).FTPProps.Credentials, CType(LVItem, FTPLVItem).FTPProps.Passive, CType(LVItem, FTPLVItem).FTPProps.ReadOnly, Nothing)
                                ' Path now holds the chosen folder, so the later Path = Me.Path
                                ' checks compare the dialog's folder with the folder the list is
                                ' showing.
                                Path = PathNew.ToString
                            Catch ex As Exception
                                MsgBox(ex.Message)
                                NewName = ""
                                LVItem.BackColor = OldSelLVItemBackColor
                                GoTo Ask_new_Filename
                            End Try
                        Else
                            ' Cancelling leaves NewName empty, which skips all server work and
                            ' goes to the unsaved-collection cleanup at the end.
                            NewName = ""
                        End If
                    End With
                End Using
                LVItem.BackColor = OldSelLVItemBackColor
            Else
                ' Without a prompt the item's Name must be a full absolute URI; New Uri throws
                ' here and nothing in this branch catches it.
                NewName = LVItem.Name
                PathNew = New Uri(Path)
                FileNameNew = New Uri(NewName)

                If FileNameNew.Scheme <> System.Uri.UriSchemeFtp AndAlso FileNameNew.Scheme <> System.Uri.UriSchemeHttp AndAlso FileNameNew.Scheme <> System.Uri.UriSchemeHttps Then
                    MsgBox(GetLang("WrongSchema", "Die eingegebenen Daten ergeben keine gültige Adresse!", "general"))
                    NewName = ""
                    GoTo Ask_new_Filename
                End If
                NewName = FileNameNew.ToString

                NewFTPProps = New clsFTPWebDav.FTPProps(PathNew, IO.Path.GetFileName(NewName), "", CType(LVItem, FTPLVItem).FTPProps.Credentials, CType(LVItem, FTPLVItem).FTPProps.Passive, CType(LVItem, FTPLVItem).FTPProps.ReadOnly, Nothing)
            End If
            If String.IsNullOrEmpty(Path) = True Then Path = NewFTPProps.GetDirectory

            If NewName <> "" Then
                Try

                    ' An existing target is first backed up and then overwritten; a missing target
                    ' is created in the Else branch further down.
                    If clsFTPWebDav.FileExists(NewFTPProps, "") = True Then
                        gStatus = "clsPictureFTPListview.SaveLVItem File exists"
                        ' With blnOverWrite set the question is skipped, and DialogResult keeps
                        ' the dialog's OK or its default value, neither of which is No, so the
                        ' retry below is not taken.
                        If blnOverWrite = False Then DialogResult = MessageBox.Show(String.Format(GetLang("FileExistsOverwrite", "Die Datei {0} existiert bereits! Überschreiben?", Me), NewName), "File exists", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If DialogResult = Windows.Forms.DialogResult.No Then GoTo Ask_new_Filename

                        If DialogResult = Windows.Forms.DialogResult.Yes OrElse blnOverWrite = True Then
                            ' FileExistsProps is the backup location; it is passed to AddToUndo
                            ' and is also used by the error handler to rename the backup back when
                            ' nothing was saved.
                            FileExistsProps = clsFTPWebDav.GetFTPBackPath(NewFTPProps)
                            If LVItemProps.Img IsNot Nothing Then

                                ' The existing file is moved to the backup path before the upload,
                                ' so its old content remains reachable through the undo entry.
                                clsFTPWebDav.RenameFile(NewFTPProps, FileExistsProps)

                                Try
                                    ' Any stale thumbnail is deleted so it is rebuilt from the new
                                    ' content; errors are ignored because the thumbnail may not
                                    ' exist.
                                    clsFTPWebDav.DeleteFile(clsFTPWebDav.GetThumbFileName(NewFTPProps), NewFTPProps.ServerUri, NewFTPProps.Folder, NewFTPProps.Credentials, NewFTPProps.Passive)
                                Catch
                                End Try

                                gStatus = "clsPictureFTPListview.SaveLVItem clsGrafics.SaveImg"
                                clsFTPWebDav.UploadImage(LVItemProps.Img, NewFTPProps)
                                ' extFileInfo is read again from the server after the upload, so
                                ' the list entry inserted below shows the new file's data.
                                NewFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(NewFTPProps, "")

                                blnsaved = True
                                FileRenamedTo = NewName
                                ' The unsaved entry is looked up by the target URI; if found, its
                                ' list entry is removed by key so InsertLVItem can add it again,
                                ' otherwise the miss is only logged.
                                If _colUnsavedItems.Contains(NewName) = True Then
                                    gStatus = "clsPictureFTPListview.SaveLVItem Remove OldName From Unsaved " & NewName
                                    _colUnsavedItems.Remove(NewName)
                                    LVItem.BackColor = Color.White
                                    RemoveByKey(NewName)
                                Else
                                    gStatus = "clsPictureFTPListview.SaveLVItemUnsavedItem " & NewName & " not found!"
                                    gLog.WriteEntry(gStatus)
                                End If

                                ' The list gets the saved file only when the target folder is the
                                ' one currently shown.
                                If Path = Me.Path Then InsertLVItem(NewFTPProps, False, True, True, Nothing, Nothing, False, True)
                                AddToUndo(NewFTPProps, FileExistsProps, GetLang("Change", "Ändern", "general"), clsUndo.EnumActionType.saved, LVItem, Path, Nothing, False, LVItemProps.Img, "")

                                ' The in-memory image is dropped only when the item was saved
                                ' under its own name; saving under another name keeps the edited
                                ' image on the original item.
                                If LVItem.Name = NewName Then LVItemProps.Img = Nothing
                            Else
                                ' Without an image this is a copy of the remote file over an
                                ' existing target; when the target is the item itself, nothing is
                                ' copied.
                                If NewName <> LVItem.Name Then
                                    clsFTPWebDav.RenameFile(NewFTPProps, FileExistsProps.File)
                                    Try
                                        clsFTPWebDav.DeleteFile(clsFTPWebDav.GetThumbFileName(NewFTPProps), NewFTPProps.ServerUri, NewFTPProps.Folder, NewFTPProps.Credentials, NewFTPProps.Passive)
                                    Catch
                                    End Try
                                    gStatus = "clsPictureFTPListview.SaveLVItem Copy File " & NewName
                                    clsFTPWebDav.Copy(CType(LVItem, FTPLVItem).FTPProps, NewFTPProps, True)
                                    blnsaved = True
                                    AddToUndo(NewFTPProps, FileExistsProps, GetLang("Change", "Ändern", "general"), clsUndo.EnumActionType.copied, LVItem, Path, Nothing, False, Nothing, "")
                                    FileRenamedTo = NewName
                                    NewFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(NewFTPProps, "")
                                    InsertLVItem(NewFTPProps, False, True, True, Nothing, Nothing, False, True)
                                End If
                            End If

                        End If
                    Else
                        ' The target does not exist and the item carries an image, so a new file
                        ' is uploaded.
                        If LVItemProps.Img Is Nothing = False Then
                            gStatus = "clsPictureFTPListview.SaveLVItem Only Image exists"
                            Dim OldName As String
                            Dim blnFileExists As Boolean

                            OldName = LVItem.Name
                            ' If no file with the item's old file name exists in the target
                            ' folder, the item takes the new URI and text. Otherwise it keeps its
                            ' name, and its image and unsaved entry stay in place further down.
                            If clsFTPWebDav.FileExists(NewFTPProps, IO.Path.GetFileName(OldName)) = False Then
                                gStatus = "clsPictureFTPListview.SaveLVItem Change LVItem.Name: " & NewName
                                LVItem.Name = NewName
                                LVItem.Text = IO.Path.GetFileName(NewName)
                                blnFileExists = False
                            Else
                                blnFileExists = True
                            End If

                            gStatus = "clsPictureFTPListview.SaveLVItem clsgrafics.saveImg: " & NewName
                            Try
                                clsFTPWebDav.DeleteFile(clsFTPWebDav.GetThumbFileName(NewFTPProps), NewFTPProps.ServerUri, NewFTPProps.Folder, NewFTPProps.Credentials, NewFTPProps.Passive)
                            Catch
                            End Try
                            clsFTPWebDav.UploadImage(LVItemProps.Img, NewFTPProps)
                            NewFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(NewFTPProps, "")
                            blnsaved = True
                            ' The undo entry carries the image only when the item was renamed,
                            ' together with OldName so the original key can be restored.
                            AddToUndo(NewFTPProps, Nothing, GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.created, LVItem, Path, Nothing, False, If(blnFileExists = True, Nothing, LVItemProps.Img), OldName)
                            FileRenamedTo = NewName
                            ' An image save requires an unsaved entry under OldName. Without one,
                            ' the ApplicationException goes to the handler below after the upload
                            ' has already happened; blnsaved is True by then, so no rollback
                            ' rename runs.
                            If _colUnsavedItems.Contains(OldName) Then
                                gStatus = "clsPictureFTPListview.SaveLVItem Remove OldName From Unsaved " & OldName
                                If blnFileExists = False Then
                                    ' The redo entry tied to the unsaved item is removed before
                                    ' the item leaves the collection.
                                    ClsGlobal.RemoveFromRedo(_colUnsavedItems.Item(OldName))
                                    _colUnsavedItems.Remove(OldName)
                                    LVItemProps.Img = Nothing
                                    RemoveByKey(NewName)
                                End If
                            Else
                                Throw New ApplicationException("UnsavedItem " & OldName & " not found!")
                            End If

                            If Path = Me.Path Then InsertLVItem(NewFTPProps, False, True, True, Nothing, Nothing, False, True)
                        Else
                            gStatus = "clsPictureFTPListview.SaveLVItem CopyFile LVitem.Name " & LVItem.Name & " FileName " & NewName
                            ' With no image and no existing target, the file is copied with this
                            ' class's own Copy and not with clsFTPWebDav.Copy.
                            Copy(CType(LVItem, FTPLVItem).FTPProps, NewFTPProps, True, Nothing, False, False)
                            blnsaved = True
                            FileRenamedTo = NewName

                        End If
                    End If

                    ' The event is raised for every branch that reaches here without an exception,
                    ' including an existing target with the same name and no image, where nothing
                    ' was written.
                    MyBase.RaiseFileSaved(LVItem, NewName)

                Catch ex As Exception
                    blnDeleted = True
                    MsgBox(GetLang("ErrorSavingPictureex", "Fehler beim abspeichern der Datei ", Me) & NewName & vbNewLine & ex.Message)
                    Try
                        ' Rollback runs only when nothing was saved and a backup was made. It
                        ' renames the backup to the target name unless the last undo entry's
                        ' OrigPath equals NewName. With an empty undo list the rename always runs.
                        If blnsaved = False AndAlso FileExistsProps IsNot Nothing AndAlso String.IsNullOrEmpty(FileExistsProps.FullUri.ToString) = False Then
                            If Undo.Count > 0 AndAlso Undo(Undo.Count - 1).OrigPath <> NewName Then
                            Else
                                If Undo.Count <> 0 Then GoTo Exit_Saveitem
                            End If
                            clsFTPWebDav.RenameFile(FileExistsProps, IO.Path.GetFileName(NewName))
Exit_Saveitem:
                        End If
                    Catch ex2 As Exception
                        MsgBox(ex2.Message)
                    End Try
                End Try
            Else
                ' With no target name, the item can still be removed from the unsaved collection
                ' when the caller asks for it.
                If blnRemoveFromUnsaved = True Then
                    If colUnsavedItems.Contains(LVItem.Name) = True Then colUnsavedItems.Remove(LVItem.Name)
                End If
            End If
            Return FileRenamedTo
        Else
            Return MyBase.SaveLVItem(LVItem, blnPrompt, blnOverWrite, Index, Path, blnRemoveFromUnsaved)
        End If
    End Function

    ''' <summary>
    ''' A non-empty language is stored globally first, so that both FTP context menus and the base
    ''' class localise with it.
    ''' </summary>
    Public Overrides Sub Initlang(Optional ByVal Language As String = "")
        If Language <> "" Then
            ClsGlobal.Language(True) = Language
        End If
        InitCmnu(CMnuPPFTPListview, Me.Name)
        InitCmnu(cMnuInsert, Me.Name)
        MyBase.Initlang(Language)
    End Sub


    Public Overrides Sub LoadListView(ByVal path As String, ByVal VirtualMode As Boolean, ByVal ShowSubFolders As Boolean)
        ' If the FTP context menu is active and an earlier menu was remembered, __cmnuFile's
        ' drop-down is rebuilt from that menu's items and the earlier menu is restored. Clearing
        ' _FTPProps and _Path keeps the previous FTP listing's state out of the base load.
        If Me.ContextMenuStrip Is CMnuPPFTPListview AndAlso _lastContextMenu IsNot Nothing Then
            If __cmnuFile IsNot Nothing Then
                ClsGlobal.InitCMenu(__cmnuFile.DropDownItems, _lastContextMenu.Items)
            End If
            Me.ContextMenuStrip = _lastContextMenu
        End If
        _FTPProps = Nothing
        _Path = Nothing
        MyBase.LoadListView(path, VirtualMode, ShowSubFolders)
    End Sub

    ''' <summary>
    ''' Same menu handling as the other overload, except that the FTP state is cleared before the
    ''' menu is restored.
    ''' </summary>
    Public Overrides Sub LoadListView(ByVal ColFiles As Specialized.StringCollection)
        _FTPProps = Nothing
        _Path = Nothing

        If Me.ContextMenuStrip Is CMnuPPFTPListview AndAlso _lastContextMenu IsNot Nothing Then
            If __cmnuFile IsNot Nothing Then
                ClsGlobal.InitCMenu(__cmnuFile.DropDownItems, _lastContextMenu.Items)
            End If
            Me.ContextMenuStrip = _lastContextMenu
        End If
        MyBase.LoadListView(ColFiles)
    End Sub

    Public Overrides Sub OnScrollFinished(Optional ByVal ReFresh As Boolean = False)
        Dim LV As ListViewItem

        gStatus = "clsPictureFTPListview.OnScrollFinished Start"

        ' Drawing is skipped when it is suppressed by any of these flags, in virtual mode, with an
        ' empty list, during sorting or during shutdown.
        If (_blnDontCallOnScrollFinished = True OrElse VirtualMode OrElse LoadPicsOnScroll OrElse Me.Items.Count < 1 OrElse ClsGlobal.gShutdown = True OrElse blnIsSorting = True OrElse blnDontGetPicturesOnScroll = True) Then
            gStatus = "clsPictureFTPListview.OnScrollFinished Exit"
            Exit Sub
        End If
        Try
            If Me.Visible = True AndAlso isLoading = False Then

                gStatus = "clsPictureFTPListview.OnScrollFinished Enumerating Items"

                gStatusProgressbar.Minimum = 0
                ' The progress bar counts every item, including items that are not drawn, so it
                ' reaches Items.Count at the end.
                gStatusProgressbar.Maximum = Me.Items.Count
                gStatusProgressbar.Value = 0
                gStatusProgressbar.Visible = True
                For Each LV In Me.Items
                    If ClsGlobal.gShutdown = True Then Exit Sub

                    If LV Is Nothing = False AndAlso LV.Index > -1 Then
                        Try
                            ' Only items whose bounds intersect the visible client area are drawn;
                            ' the others only advance the progress bar.
                            If ClientRectangle.IntersectsWith(LV.Bounds) Then
                                Scroll = -1
                                SetStatusLabel(GetLang("DrawItem", "Zeichne Bild ", Me) & LV.Name)
                                gStatus = "clsPictureFTPListview.OnScrollFinished Drawitem: " & LV.Name


                                DrawLVItem(LV, ReFresh, False)
                            End If
                        Catch ex As Exception
                            Try
                                gLog.WriteException(ex)
                            Catch
                            End Try
                            ' The first drawing error is logged and ends the loop; the jump still
                            ' hides the progress bar.
                            GoTo exit_function
                        End Try
                    End If
                    gStatusProgressbar.Value += 1
                Next
exit_function:
                gStatusProgressbar.Visible = False
            End If
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
        Finally
        End Try
        gStatus = "clsPictureFTPListview.OnScrollFinished Finished"

    End Sub


    Public Overrides Sub ucPictureListview_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs)
        Dim strLabel As String
        Dim OldSelLVItem As FTPLVItem
        Dim NewFTPProps As clsFTPWebDav.FTPProps

        strLabel = e.Label
        ' An empty label or a missing item index cancels the edit so the old text stays.
        If String.IsNullOrEmpty(strLabel) OrElse e.Item = -1 Then
            e.CancelEdit = True
            Exit Sub
        End If

        _SelLVItem = Me.Items(e.Item)

        If _SelLVItem IsNot Nothing AndAlso TypeOf (_SelLVItem) Is FTPLVItem Then
            OldSelLVItem = CType(_SelLVItem, FTPLVItem)
            ' A clone is edited so the original props stay unchanged as the rename source and for
            ' the undo entry.
            NewFTPProps = OldSelLVItem.FTPProps.Clone

            If String.IsNullOrEmpty(NewFTPProps.File) = False Then
                NewFTPProps.File = strLabel
            ElseIf String.IsNullOrEmpty(NewFTPProps.Folder) = False Then
                NewFTPProps.Folder = strLabel
            Else
                e.CancelEdit = True
                Exit Sub
            End If


            Try
                ' The server rename comes first; undo, the list and the tree are updated only
                ' after it succeeds.
                clsFTPWebDav.RenameFile(OldSelLVItem.FTPProps, NewFTPProps)

                RemoveFromRedo(_SelLVItem)
                AddToUndo(OldSelLVItem.FTPProps.Clone, NewFTPProps, GetLang("Rename", "umbenennen", "general"), clsUndo.EnumActionType.renamed, SelLVItem, SelImagePath, Nothing, False, Nothing, "")

                ' The list entry is found by the old full URI, which is why this runs before the
                ' original props are changed.
                UpdateLVItem(NewFTPProps, OldSelLVItem.FTPProps.FullUri.ToString, False, False)

                If String.IsNullOrEmpty(NewFTPProps.File) = False Then
                    OldSelLVItem.FTPProps.File = strLabel
                Else
                    ' For folders the tree node is removed under the old URI key before Folder
                    ' changes, then inserted again with the new name.
                    tvFTP.RemoveNodeByKey(OldSelLVItem.FTPProps.FullUri.ToString, False)
                    OldSelLVItem.FTPProps.Folder = strLabel
                    tvFTP.InsertFTPDir(OldSelLVItem.FTPProps)
                End If
            Catch ex As Exception
                ' If the rename fails for an item that is still unsaved, it is renamed only
                ' locally: the collection entry, the item name and text, the tag path and the
                ' tooltip all take the new URI.
                If colUnsavedItems.Contains(OldSelLVItem.FTPProps.FullUri.ToString) Then
                    _colUnsavedItems.Item(OldSelLVItem.FTPProps.FullUri.ToString).FileName = NewFTPProps.FullUri.ToString
                    AddToUndo(OldSelLVItem.FTPProps.FullUri.ToString, NewFTPProps.FullUri.ToString, GetLang("Rename", "Umbenennen", Me), clsUndo.EnumActionType.renamed, _SelLVItem, _SelImagePath, Nothing, False, Nothing, "")
                    RemoveFromRedo(_SelLVItem)
                    _SelLVItem.Name = NewFTPProps.FullUri.ToString
                    _SelLVItem.Text = e.Label
                    CType(_SelLVItem.Tag, LVItemProps).Path = _SelLVItem.Name
                    SetLVToolTipText(_SelLVItem)
                    If e.Label <> strLabel Then e.CancelEdit = True
                    OldSelLVItem.FTPProps = NewFTPProps
                Else
                    ' Any other failure cancels the edit so the label reverts, and the error is
                    ' passed to the central handler.
                    e.CancelEdit = True
                    clsErrorHandling.HandleError(ex, "clsPictureFTPListview.ucPictureListview_AfterLabelEdit")
                End If
            End Try
        Else
            ' Items that are not FTPLVItem are handled by the base class.
            MyBase.ucPictureListview_AfterLabelEdit(sender, e)
        End If
    End Sub
End Class
