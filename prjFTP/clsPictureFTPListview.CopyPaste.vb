' Implements copy, cut and paste for an FTP picture list view, loads thumbnails for its items and
' uploads local files and folders to the current FTP folder. The copy handler splits the selection
' into FTP items, kept in _colCopy with only their names on the clipboard, and local paths, put on
' the clipboard as a file drop list and remembered in copyFileList or cutFileList. The paste
' handler reads those back and copies or moves FTP items with Copy/Move, copies or moves a folder
' taken from tvFTP with CopyDir/MoveDir, uploads dropped files through UploadFile, or inserts a
' clipboard bitmap. GetInsertPathFTP supplies collision-free file names to uploads and inserts,
' checking list keys of the form "UserName@Uri", unsaved items and the server. For FTP items,
' paste works only after CMnuCopy_Click has run in the same process, because only _colCopy holds
' the items themselves.
Imports System.IO
Imports System.Net

Imports LibBrabeTro
Imports LibBrabeTro.clsPDLstv
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsFTPWebDav
Imports LibBrabeTro.clsGrafics

Partial Public Class clsPictureFTPListview
    Inherits PictureListView.ucPictureListview

    ''' <summary>
    ''' Scans one pixel at a time from pt toward the client edge in the hinted direction and returns
    ''' the first item GetItemAt finds on that row or column. Example: pt (50, 20) with Left tests x
    ''' = 50, 49 … down to ClientRectangle.Left at y = 20. Returns Nothing for an empty list, when
    ''' no item lies on the path, or when pt is already past that edge, so the loop never runs.
    ''' </summary>
    Protected Overridable Function FindNearestItem(ByVal dir As SearchDirectionHint, _
    ByVal pt As Point) As ListViewItem

        Dim nearestitem As ListViewItem = Nothing
        If Me.Items.Count > 0 Then


            ' One-pixel steps find the closest item but cost one hit test per pixel of distance.
            Dim dx As Integer = 1
            Dim dy As Integer = 1
            Select Case dir
                Case SearchDirectionHint.Left
                    For x As Integer = pt.X To Me.ClientRectangle.Left Step -dx
                        nearestitem = Me.GetItemAt(x, pt.Y)
                        If nearestitem IsNot Nothing Then
                            Return nearestitem
                        End If
                    Next
                Case SearchDirectionHint.Right
                    For x As Integer = pt.X To Me.ClientRectangle.Right Step dx
                        nearestitem = Me.GetItemAt(x, pt.Y)
                        If nearestitem IsNot Nothing Then
                            Return nearestitem
                        End If
                    Next
                Case SearchDirectionHint.Up
                    For y As Integer = pt.Y To Me.ClientRectangle.Top Step -dy
                        nearestitem = Me.GetItemAt(pt.X, y)
                        If nearestitem IsNot Nothing Then
                            Return nearestitem
                        End If
                    Next
                Case SearchDirectionHint.Down
                    For y As Integer = pt.Y To Me.ClientRectangle.Bottom Step dy
                        nearestitem = Me.GetItemAt(pt.X, y)
                        If nearestitem IsNot Nothing Then
                            Return nearestitem
                        End If
                    Next
            End Select
        End If
        ' Only reached without a hit, so the value is Nothing here.
        Return nearestitem
    End Function
    ''' <summary>
    ''' On focus, the items of the previously selected context menu are passed with the edit menu's
    ''' drop-down items to InitCMenu before this control's own menu becomes SelectedContextMenu, so
    ''' the order of these two steps matters.
    ''' </summary>
    Private Sub clsPictureFTPListview_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Enter
        If _EditMenu IsNot Nothing Then
            If SelectedContextMenu IsNot Nothing Then
                InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
            End If
            SelectedContextMenu = ContextMenuStrip
        End If
    End Sub

    Private Sub clsPictureFTPListview_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Delete acts only while CMnuPPFTPListview is the assigned context menu; with any other
        ' menu the key is ignored.
        If Me.ContextMenuStrip Is CMnuPPFTPListview AndAlso e.KeyCode = Keys.Delete Then
            cMnuDelete_Click(sender, e)
        End If

    End Sub

    ''' <summary>
    ''' Shared by Copy and Cut; the sender alone decides cut mode. FTP items are collected as
    ''' objects, while any other item is taken to be a local file and is added by its Name, its
    ''' path, to the file drop list.
    ''' </summary>
    Private Sub CMnuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMnuCopy.Click, CMnuCut.Click
        gStatus = "clsPictureFTPListview.CmnuCopy_Click Start"
        Dim colCopy As New clsColFTPLVItems
        Dim filedroplist As New Specialized.StringCollection
        colCopy.blnCut = (sender Is CMnuCut)
        ' In virtual mode the selection is read from ColSelected instead of SelectedItems.
        If Me.VirtualMode Then
            For Each LVItem As ListViewItem In ColSelected
                If TypeOf LVItem Is FTPLVItem Then

                    colCopy.Add(CType(LVItem, FTPLVItem))
                Else
                    filedroplist.Add(LVItem.Name)
                End If
            Next
            ' The count covers both kinds of item, FTP and local.
            gStatus = ColSelected.Count & " Items copied"
        Else
            For Each LVItem As ListViewItem In SelectedItems
                If TypeOf LVItem Is FTPLVItem Then
                    colCopy.Add(CType(LVItem, FTPLVItem))
                Else
                    filedroplist.Add(LVItem.Name)
                End If
            Next
            gStatus = SelectedItems.Count & " Items copied"
        End If
        If filedroplist.Count > 0 Then
            Try
                Clipboard.SetFileDropList(filedroplist)
            Catch ex As Exception
                gStatus = ex.Message
                filedroplist.Clear()
            End Try
        End If
        If colCopy.Count > 0 Then
            ' The clipboard gets the items' names under the collection's type, which enables
            ' Paste, and _colCopy keeps the collection for paste: Mono serializes clipboard data
            ' even within the program, and the items can't be serialized.
            Clipboard.SetDataObject(New DataObject(GetType(clsColFTPLVItems).FullName, String.Join(vbLf, colCopy)))
            _colCopy = colCopy
        Else
            ' Clearing it stops a later paste from reusing FTP items from an earlier copy.
            _colCopy = Nothing
        End If
        ' Only one of the two lists is kept at a time. Paste compares the clipboard's drop list
        ' with cutFileList to see whether the files were cut.
        If colCopy.blnCut Then
            If copyFileList IsNot Nothing Then copyFileList.Clear()
            cutFileList = filedroplist
            blnCut = True
        Else
            If cutFileList IsNot Nothing Then
                cutFileList.Clear()
            End If
            copyFileList = filedroplist
            blnCut = False
        End If
    End Sub

    ''' <summary>
    ''' Chooses a source in order: the item-collection marker format, an FTP folder's props, then
    ''' any remaining data with _colCopy as fallback. FTP items are then pasted unless the clipboard
    ''' also holds a file drop. Otherwise a drop list is uploaded, or a bitmap is inserted as a new
    ''' image.
    ''' </summary>
    Friend Sub CMnuPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMnuPaste.Click
        Dim blnInsertFinished As Boolean

        Dim ColCopy As clsColFTPLVItems
        Dim ftppropsCopy As clsFTPWebDav.FTPProps

        ' GetDataPresent with a type checks the format named by the type's full name, which is the
        ' string format set in CMnuCopy_Click.
        If Clipboard.GetDataObject().GetDataPresent(GetType(clsPictureFTPListview.clsColFTPLVItems)) Then
            ColCopy = TryCast(Clipboard.GetDataObject().GetData(GetType(clsColFTPLVItems)), clsColFTPLVItems)
            ' The clipboard holds the items' names, not the items (see CMnuCopy_Click), so the
            ' in-process copy kept in _colCopy is used instead.
            If ColCopy Is Nothing Then
                gStatus = "clsPictureFTPListview.CMnuPaste_Click Clipboard empty!"
                ColCopy = _colCopy
            End If
        ElseIf Clipboard.GetDataObject().GetDataPresent(GetType(clsFTPWebDav.FTPProps)) Then

            ' A folder copied in the tree may be on the clipboard or only in tvFTP.CopiedFTPProps,
            ' so both are tried.
            ftppropsCopy = TryCast(Clipboard.GetDataObject().GetData(GetType(clsFTPWebDav.FTPProps)), clsFTPWebDav.FTPProps)
            If ftppropsCopy Is Nothing Then
                ftppropsCopy = tvFTP.CopiedFTPProps
            End If

            If ftppropsCopy IsNot Nothing AndAlso _
                Not tvFTP.blnInterrupt Then
                ' The tree's cut flag is reset after the move, so pasting the same folder again
                ' copies it instead of moving it a second time.
                If tvFTP.blnCut Then
                    MoveDir(ftppropsCopy, _FTPProps, True, Nothing, False, False)
                    tvFTP.blnCut = False
                Else
                    CopyDir(ftppropsCopy, _FTPProps, True, Nothing, False, False)
                End If
            End If

            ' Setting this to Nothing skips the item-paste block below, so a folder paste never
            ' also pastes items.
            ColCopy = Nothing
        Else
            gStatus = "clsPictureFTPListview.CMnuPaste_Click Clipboard does not contain data Object!"
            ' Even with unrelated clipboard data, the items from the last copy in this process are
            ' still pasted, as long as no file drop is present.
            ColCopy = _colCopy
        End If
        ' A file drop on the clipboard takes precedence over _colCopy, so local files copied later
        ' win over older FTP items.
        If Not Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) AndAlso ColCopy IsNot Nothing Then

            Try
                For Each LVItemColCopy As FTPLVItem In ColCopy

                    ' The source folder URI is rebuilt from the item's server and folder and
                    ' compared with the current folder. Pasting into the same folder aborts the
                    ' whole paste, including items not yet handled.
                    Dim uTarget As Uri = clsFTPWebDav.CreateNewURI(LVItemColCopy.FTPProps.ServerUri, "/" & LVItemColCopy.FTPProps.Folder)
                    If uTarget <> _FTPProps.FullUri Then

                        Try
                            If ColCopy.blnCut Then
                                Move(LVItemColCopy.FTPProps, _FTPProps, True, Nothing, False, False)
                            Else
                                Copy(LVItemColCopy.FTPProps, _FTPProps, True, Nothing, False, False)
                            End If
                        Catch wex As WebException
                            ' When the server call fails but the item still holds an in-memory
                            ' image, that image is inserted into the current folder under the
                            ' item's file name instead. Without an image, only the message is
                            ' shown and the loop goes on with the next item.
                            Dim lvitemProp As LVItemProps = DirectCast(LVItemColCopy.Tag, LVItemProps)
                            If lvitemProp.Img IsNot Nothing Then
                                InsertLVItem(lvitemProp.Img, New clsFTPWebDav.FTPProps(_FTPProps.ServerUri, LVItemColCopy.FTPProps.File, _FTPProps.Folder, _FTPProps.Credentials, _FTPProps.Passive, _FTPProps.ReadOnly, Nothing), False, True, False, Nothing, Nothing, Nothing, False)
                                blnInsertFinished = True
                            Else
                                MsgBox(wex.Message)
                            End If

                        End Try


                    Else
                        MsgBox(GetLang("CantPasteFTPLVItemInSAMEFolder", "Die Daten können nicht nochmals in denselben Ordner eingefügt werden!", Me))
                        Exit Sub
                    End If
                Next

                OnScrollFinished(False)
            Catch ex As Exception
                MsgBox(ex.Message)
                blnInsertFinished = False
            Finally
            End Try
        ElseIf Clipboard.GetDataObject().GetDataPresent(DataFormats.FileDrop, True) Then
            Dim strColText As Specialized.StringCollection
            strColText = Clipboard.GetFileDropList
            ' The drop list counts as cut only if it equals the list saved by the last cut.
            Dim blnIsCutted As Boolean = (blnCut AndAlso StringCollectionEquals(strColText, cutFileList))
            If strColText.Count > 0 Then
                Try
                    gStatusProgressbar.Value = 0
                    For Each filePath As String In strColText
                        ' The maximum is set on the first pass. Example: three paths set Maximum 3
                        ' and Value 1, 2, 3.
                        If gStatusProgressbar.Maximum <> strColText.Count Then
                            gStatusProgressbar.Maximum = strColText.Count
                            gStatusProgressbar.Value = 0
                        End If
                        gStatusProgressbar.Visible = True
                        gStatusProgressbar.Value += 1
                        ' Paths matching RegExBak are skipped but still advance the progress bar.
                        If Not RegExBak.IsMatch(filePath) Then
                            UploadFile(filePath, _FTPProps)
                        End If
                        blnInsertFinished = True
                    Next
                    OnScrollFinished(False)
                    gStatusProgressbar.Visible = False

                Catch ex As Exception
                    gStatusProgressbar.Visible = False
                    MsgBox(ex.Message)
                    blnInsertFinished = False
                Finally
                End Try
            End If
        ElseIf Not blnInsertFinished AndAlso Clipboard.GetDataObject().GetDataPresent(DataFormats.Bitmap, True) Then
            path = path
            CopyMove = enumCopyMove.undefined
            Dim bm As Image = CType(Clipboard.GetDataObject.GetData(DataFormats.Bitmap, True), Bitmap)
            If bm IsNot Nothing AndAlso bm.Width > 0 AndAlso bm.Height > 0 Then
                ' The name is found with AddCopy False and AddNumber True, so the first free
                ' candidate among PasteImage000.jpg, PasteImage001.jpg, … is used.
                Dim ftppropsNew As clsFTPWebDav.FTPProps = _FTPProps.Clone
                ftppropsNew.File = GetInsertPathFTP(FTPProps, "PasteImage.jpg", False)
                InsertLVItem(bm, ftppropsNew, False, True, False, Nothing, Nothing, Nothing, False)
                OnScrollFinished(False)
                blnInsertFinished = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Stores which insert choice was clicked in _cmnuInsertRes; a click from any other sender
    ''' gives undefined.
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
    ''' Runs UpdateLVItem for each selected FTP item; local items in the selection are ignored.
    ''' </summary>
    Private Sub cmnuUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuUpdate.Click
        gStatus = "clsPictureFTPListview.cmnuUpdateClick Start"
        If Me.VirtualMode Then
            For Each LVItem As ListViewItem In ColSelected
                If TypeOf LVItem Is FTPLVItem Then
                    UpdateLVItem(CType(LVItem, FTPLVItem).FTPProps, "", False, False)
                End If
            Next
        Else
            For Each LVItem As ListViewItem In SelectedItems
                If TypeOf LVItem Is FTPLVItem Then
                    UpdateLVItem(CType(LVItem, FTPLVItem).FTPProps, "", False, False)
                End If
            Next
        End If
        OnScrollFinished(False)

    End Sub
    Public Overloads Overrides Sub GetPicsForLVItem(ByRef LVItem As ListViewItem, Optional ByVal refresh As Boolean = False)
        gStatus = "clsPictureFTPListview.GetPicsForLVItem Start"

        Dim strPath As String
        Dim strarr() As String
        ' Item keys have the form "UserName@Uri" (see GetInsertPathFTP), so the segment after
        ' the last "@" is parsed as the URI; a rooted local path, whose file name may hold an
        ' "@", is parsed whole. Local items with a file scheme go to the base class loader.
        strarr = LVItem.Name.Split(New Char() {CChar("@")})
        strPath = strarr(strarr.GetUpperBound(0))
        Dim itemUri As Uri = If(IO.Path.IsPathRooted(LVItem.Name), New Uri(LVItem.Name), New Uri(strPath))
        If itemUri.Scheme = Uri.UriSchemeFile Then
            MyBase.GetPicsForLVItem(LVItem, refresh)
        Else

            Dim pic As Image
            Dim thumb As Image
            ' Images are loaded only for items without an image index yet, or when refresh is
            ' requested.
            If LVItem.ImageIndex = -1 OrElse refresh Then
                Try

                    Dim lvFTPProps As clsFTPWebDav.FTPProps = DirectCast(LVItem, FTPLVItem).FTPProps
                    Dim props As LVItemProps = CType(LVItem.Tag, LVItemProps)
                    gStatus = "clsPictureFTPListview.GetPicsForLVItem GetImage for " & strPath
                    ' Pink marks an item shown from its in-memory image (props.Img), and white
                    ' marks one loaded from the server. The colour is switched each way only from
                    ' the other of these two colours, so custom colours stay.
                    If FileExists(lvFTPProps, "") OrElse props.Img IsNot Nothing Then
                        If props.Img Is Nothing Then
                            If LVItem.BackColor = Drawing.Color.Pink Then
                                LVItem.BackColor = Drawing.Color.White
                            End If
                            Dim picFTP As Image = Nothing
                            Dim thumbFTP As Image = Nothing

                            ' Full picture and thumbnail are fetched from the server and stored
                            ' under the item's name as key.
                            clsFTPWebDav.GetThumbsOfFTPProps(lvFTPProps, picFTP, thumbFTP, False)
                            MyBase.SetImages(LVItem, picFTP, thumbFTP, LVItem.Name)
                        Else
                            pic = props.Img
                            If LVItem.BackColor = Drawing.Color.White Then
                                LVItem.BackColor = Drawing.Color.Pink
                            End If
                            ' _ThumbsFast chooses between the two scaling routines for the
                            ' in-memory image.
                            If Not _ThumbsFast Then
                                GetLargeSmallImage(LVItem, pic, LVItem.Name)
                            Else
                                GetLargeSmallImageFast(LVItem, pic)
                            End If
                        End If
                    ElseIf lvFTPProps.extFileInfo.FileType <> clsFTPWebDav.ExtFileInfo.ExtFileType.Normal Then
                        pic = clsFTPWebDav.GetPictureFolderImage(ThumbSize, lvFTPProps, bgImage, 4, ThumbSize \ 20)
                        ' Both image lists get one entry each, so the new large image and its
                        ' 32-pixel thumbnail share the index set on the item.
                        Me.LargeImageList.Images.Add(pic)
                        thumb = GetThumb(32, pic, False)

                        Me.SmallImageList.Images.Add(thumb)
                        LVItem.ImageIndex = Me.LargeImageList.Images.Count - 1
                    Else
                        ' A file that is neither on the server nor in memory, or any failure while
                        ' loading, is shown with the DELETE resource picture.
                        pic = My.Resources.DELETE
                        GetLargeSmallImage(LVItem, pic, LVItem.Name)
                    End If
                Catch ex As Exception
                    pic = My.Resources.DELETE
                    GetLargeSmallImage(LVItem, pic, LVItem.Name)
                End Try
            End If

        End If
        gStatus = "clsPictureFTPListview.GetPicsForLVItem Finished"

    End Sub


    ''' <summary>
    ''' Works on a clone, so the caller's props stay unchanged, and returns only the chosen file
    ''' name. Tries i = 0, 1, 2, … until the name is neither a list key nor an unsaved item and does
    ''' not exist on the server. Each try is a server request, and there is no upper bound on i.
    ''' </summary>
    Public Function GetInsertPathFTP(ByVal FTPProps As clsFTPWebDav.FTPProps, ByVal FileName As String, Optional ByVal AddCopy As Boolean = True, Optional ByVal AddNumber As Boolean = True) As String
        FTPProps = FTPProps.Clone
        Dim i As Integer
        Do
            If AddCopy Then
                ' The localized "copy" format gets the counter and the original name, e.g. "Kopie
                ' 0 von a.jpg" with the default text.
                FTPProps.File = String.Format(GetLang("CopyOf", "Kopie {0} von {1}", "general"), i, FileName)
            Else
                ' With AddNumber, a.jpg gives a000.jpg, a001.jpg, …; without it, a.jpg, a0.jpg,
                ' a1.jpg, …
                FTPProps.File = IO.Path.GetFileNameWithoutExtension(FileName) & If(AddNumber, i.ToString("000"), If(i = 0, "", CStr(i - 1))) & IO.Path.GetExtension(FileName)
            End If
            i += 1

            ' Same key form "UserName@FullUri" as the item names parsed in GetPicsForLVItem.
            If Not Items.ContainsKey(FTPProps.Credentials.UserName & "@" & FTPProps.FullUri.ToString) _
                AndAlso Not _colUnsavedItems.Contains(FTPProps.Credentials.UserName & "@" & FTPProps.FullUri.ToString) _
                AndAlso Not FileExists(FTPProps, "") Then
                Exit Do
            End If
        Loop
        Return FTPProps.File
    End Function

    Public Overloads Function UploadFile(FileName As String, _
                                         ftpProps As clsFTPWebDav.FTPProps, _
                                         Optional recursive As Boolean = True, Optional ByVal InternalRecurse As Boolean = False) As Boolean
        ' Unpacks the props into the detailed overload; the file part of ftpProps is not used.
        Return UploadFile(FileName, ftpProps.ServerUri, ftpProps.Folder, ftpProps.Credentials, ftpProps.Passive, recursive, InternalRecurse)
    End Function

    ''' <summary>
    ''' Handles a local file, a local directory, or else a list item key whose in-memory image is
    ''' inserted. The result is True only from a successful file upload; directories and images
    ''' return False. Exceptions pass to the caller after the Finally block. The paste handler
    ''' catches them.
    ''' </summary>
    Public Overloads Function UploadFile(ByVal FileName As String, _
                                         ByVal ServerURI As Uri, _
                                         ByVal Folder As String, _
                                         ByVal Credentials As NetworkCredential, _
                                         ByVal Passive As Boolean, _
                                         Optional recursive As Boolean = True, _
                                         Optional ByVal InternalRecurse As Boolean = False) As Boolean
        Dim i As Integer
        gStatus = "clsPictureFTPListview.UploadFile Start"

        Dim uploadProps As New clsFTPWebDav.FTPProps(ServerURI, _
                                                  IO.Path.GetFileName(FileName), _
                                                  Folder, _
                                                  Credentials, _
                                                  Passive, _
                                                  False, _
                                                  Nothing)
        Dim strFileName As String = IO.Path.GetFileName(FileName)
        Dim blnUploadFileReturn As Boolean
        Try
            Me.Cursor = Cursors.WaitCursor
            ' On a name clash the upload gets a copy name from GetInsertPathFTP (AddCopy True).
            If FileExists(uploadProps, strFileName) Then
                strFileName = GetInsertPathFTP(uploadProps, strFileName)
            End If
            If File.Exists(FileName) Then
                SetStatusLabel(GetLang("Uploading", "Lade hoch", "general") & " " & FileName)
                blnUploadFileReturn = clsFTPWebDav.UploadFile(FileName, uploadProps, False, strFileName, False)
                ' The props are pointed at the name actually used and refreshed from the server
                ' before the item is inserted.
                uploadProps.File = strFileName
                uploadProps.extFileInfo = FileExistsExt(uploadProps, "")
                ' Nested calls pass InternalRecurse True, so only the top-level file or folder
                ' gets a list item and an undo entry.
                If Not InternalRecurse Then
                    InsertLVItem(uploadProps, False, True, False, Nothing, Nothing, False, False)
                    AddToUndo(uploadProps, Nothing, GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Create, SelLVItem, SelImagePath, Nothing, False, Nothing, "")
                End If
            ElseIf Directory.Exists(FileName) Then
                SetStatusLabel(GetLang("CreateDir", "Erstelle Verzeichnis", "general") & " " & FileName)
                ' The server URI is moved down into the current folder and the new directory is
                ' created there. uploadProps then points to that directory and is the target for
                ' its contents. A clashing directory name has already been replaced by a copy
                ' name.
                ServerURI = clsFTPWebDav.CreateNewURI(ServerURI, "/" & Folder)
                clsFTPWebDav.MakeDir(ServerURI, strFileName, Credentials, Passive)
                uploadProps.ServerUri = ServerURI
                uploadProps.Folder = strFileName
                uploadProps.File = ""
                uploadProps.extFileInfo = FileExistsExt(uploadProps, "")
                If recursive Then
                    ' Files are uploaded before subdirectories. The progress bar is reset for each
                    ' list and reused by nested calls, which reset it for their own level.
                    Dim strarrFiles() As String = Directory.GetFiles(FileName)
                    If strarrFiles.Length > 0 Then
                        gStatusProgressbar.Value = 0
                        gStatusProgressbar.Visible = True
                        i = 0
                    End If
                    For Each filePath As String In strarrFiles
                        i += 1
                        gStatusProgressbar.Maximum = strarrFiles.Length
                        gStatusProgressbar.Value = i
                        If Not RegExBak.IsMatch(filePath) Then
                            UploadFile(filePath, uploadProps, recursive, True)
                        End If
                    Next
                    Dim strarrDir() As String = Directory.GetDirectories(FileName)
                    If strarrDir.Length > 0 Then
                        gStatusProgressbar.Value = 0
                        gStatusProgressbar.Visible = True
                        i = 0
                    End If
                    For Each sDir As String In strarrDir
                        gStatusProgressbar.Maximum = strarrDir.Length
                        i += 1
                        gStatusProgressbar.Value = i
                        UploadFile(sDir, uploadProps, recursive, True)
                    Next
                End If
                If Not InternalRecurse Then
                    ' A top-level folder is added both to the list and, through InsertFTPDir, to
                    ' the tree.
                    InsertLVItem(uploadProps, False, True, True, Nothing, Nothing, False, False)
                    tvFTP.InsertFTPDir(uploadProps, True)
                    AddToUndo(uploadProps, Nothing, GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Create, SelLVItem, SelImagePath, Nothing, False, Nothing, "")
                End If
            Else

                ' Neither file nor directory exists locally, so FileName is used as an item key.
                ' The lookup gives Nothing for an unknown key, and then nothing is uploaded.
                Dim LVItem As ListViewItem = Me.Items(FileName)
                Dim props As LVItemProps = If(LVItem Is Nothing, Nothing, TryCast(LVItem.Tag, LVItemProps))
                If props IsNot Nothing Then

                    Dim pic As Image = props.Img
                    If pic IsNot Nothing AndAlso pic.Width > 0 AndAlso pic.Height > 0 Then
                        Dim ftpPropsTarget As clsFTPWebDav.FTPProps = uploadProps.Clone

                        ' The image is inserted under a fresh copy name (AddCopy and AddNumber
                        ' True).
                        ftpPropsTarget.File = GetInsertPathFTP(uploadProps, IO.Path.GetFileName(FileName), , True)

                        InsertLVItem(pic, ftpPropsTarget, False, True, False, Nothing, Nothing, Nothing, False)
                        OnScrollFinished(False)
                    End If
                End If
            End If
        Finally
            ' Runs also when an exception escapes, so the cursor and progress bar are restored in
            ' every case.
            Me.Cursor = Cursors.Default
            gStatusProgressbar.Visible = False
        End Try

        Return blnUploadFileReturn
    End Function

End Class
