' Resizes pictures, RAW files and whole folders to a chosen size and JPEG compression, writing the
' results to numbered new files, a target folder, the original names after a backup, or the
' clipboard. ResizeImages is the entry point: it sizes the slider to the first item, shows this
' form modally, asks for confirmation, then loops over the items and hands folders to
' ResizeFolder, which can recurse. The size radio buttons, the slider and _size keep each other in
' step through their change handlers. The overwrite prompt dlg and its answer res are shared
' across files and passed ByRef into folders. Per-file undo entries join one grouping undo record
' that is committed at the end. The global gBLNEsc flag, set by Escape, stops the loops between
' files.
Imports System.IO
Imports System.Linq
Imports LibBrabeTro
Imports LibBrabeTro.clsGrafics
Public Class frmResizePictures
    Implements IFrmLang
    ''' <summary>
    ''' Target length in pixels handed to SizeImage and GetJPGFromRaw. 0 marks "original size". It
    ''' is written by the slider and radio handlers, replaced per picture in keep-size mode, and
    ''' saved when the form closes.
    ''' </summary>
    Private _size As Integer
    ''' <summary>
    ''' Overwrite prompt, created on the first existing target and then reused for every later
    ''' prompt, including those inside recursive ResizeFolder calls.
    ''' </summary>
    Private dlg As dlgYesNoAlways
    ''' <summary>
    ''' Set by the OK and Cancel click handlers. ResizeImages accepts OK either from here or from
    ''' the ShowDialog return value.
    ''' </summary>
    Private _dlgRes As DialogResult
    ''' <summary>
    ''' Read without a Nothing check in ResizeImages whenever an item has no cached image, so it must be set
    ''' before ResizeImages.
    ''' </summary>
    Friend _frmViewer As frmViewer
    Public Const ClassName As String = "frmResizePictures"

    ''' <summary>
    ''' Applies the form's texts through ClsGlobal.InitLang. Load calls it without an argument,
    ''' which keeps the current global language.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        ' An empty argument leaves the stored language unchanged. Any other value replaces it for
        ' the whole program before the texts are loaded.
        If Language <> "" Then ClsGlobal.Language(True) = Language
        ClsGlobal.InitLang(Me)
        ' "Deutsch" gives "BrabeTro.chm". "English" gives "BrabeTroEnglish.chm".
        Me.Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language = "Deutsch", ".", ClsGlobal.Language & ".") & "chm"
    End Sub

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    ''' <summary>
    ''' Keeps _size in step with the size radio buttons. A change of selection raises this for both
    ''' the button losing and the button gaining the check, so only the newly checked one acts.
    ''' </summary>
    Private Sub rb_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb1024.CheckedChanged, rb800.CheckedChanged, rb640.CheckedChanged, rbOriginal.CheckedChanged, rbCustom.CheckedChanged
        Dim rb As RadioButton = sender
        If rb.Checked Then
            If rb.Name <> rbOriginal.Name AndAlso rb.Name <> rbCustom.Name Then
                ' The preset buttons' captions are read as the number itself, so rb800 showing
                ' "800" gives _size 800. A caption that is not a plain number cannot be converted
                ' here.
                _size = rb.Text
                ' A preset above Maximum, the longer side of the first picture, would make Value
                ' throw, so the bar is moved only for a preset within its range.
                If _size <= tbarPicSize.Maximum Then tbarPicSize.Value = _size
            ElseIf rb.Name = rbOriginal.Name Then
                ' Moving the slider raises tbarPicSize_ValueChanged, which sets _size to the
                ' slider value. The next line must come after it so that 0, the "original" marker,
                ' is what remains.
                tbarPicSize.Value = tbarPicSize.Maximum
                _size = 0
            ElseIf rb.Name = rbCustom.Name Then
                ' Custom simply takes whatever the slider currently shows.
                _size = tbarPicSize.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entry point for a resize run. Each item's Name is a full path and its Tag an LVItemProps.
    ''' RootDir is passed to ResizeFolder to mirror subfolders below the target folder. Steps: size
    ''' the slider, show the form modally, confirm, create the grouping undo, process each item, and
    ''' in Finally dispose images and commit the undo.
    ''' </summary>
    Public Sub ResizeImages(ByVal LVItems As clsCol.clsColLVItems, ByVal RootDir As String)
        ' True when the user kept the original size. Each picture then takes _size from its own
        ' longer side.
        Dim blnKeepSize As Boolean
        ' True only when the image was loaded from disk in this method, so this method owns it and
        ' must dispose it.
        Dim blnNoImgDispose As Boolean
        ' True when the item had no cached image. False means the item's in-memory image is
        ' resized and the list view is updated instead of a file.
        Dim blnImageCreated As Boolean
        ' Only chooses between the two status texts. It becomes true after any backup rename.
        Dim blnOverWrite As Boolean
        Dim strAction As String
        Dim intAction As clsUndo.EnumActionType
        Dim BackPath As String = ""
        ' Resized images kept for the clipboard collage, one slot per item.
        Dim Images() As Image
        ClsGlobal.gStatus = "frmResizePictures.ResizeImages Start Resizing Count: " & LVItems.Count
        Dim ext As String
        Dim psPath As String
        Dim Img As Image = Nothing
        Dim LVIP As LVItemProps
        Dim res As dlgYesNoAlways.enumYesNoAlways
        Dim undo As clsUndo = Nothing

        ' One slot per item. An empty list gives a zero-length array.
        ReDim Images(LVItems.Count - 1)
        ClsGlobal.gBLNEsc = True
        If LVItems Is Nothing = False Then
            If LVItems.Count = 0 Then Exit Sub
            ClsGlobal.DoEvents()
            ' Clearing the flag after DoEvents drops any Escape handled while pending messages
            ' were processed, so it cannot cancel this run.
            ClsGlobal.gBLNEsc = False
            Dim dlgRes As DialogResult
            Try
                If LVItems Is Nothing OrElse LVItems.Count < 1 Then Exit Sub
                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Getting max Size " & LVItems.Item(0).Name()
                ' The slider's Maximum becomes the longer side of the first item only. A 4000×3000
                ' picture gives Maximum 4000. A non-picture file gives 2000, and so does a path
                ' that is not an existing file.
                If IO.File.Exists(LVItems.Item(0).Name) Then
                    LVIP = LVItems.Item(0).Tag
                    If LVIP.Img Is Nothing Then
                        ext = Path.GetExtension(LVItems.Item(0).Name)
                        ' The extension plus a trailing dot is looked up in the dot-separated
                        ' list, lower-cased. So ".JPG" matches as ".jpg.", while ".jp" becomes
                        ' ".jp." and is not found.
                        If ext <> "" AndAlso Not ClsGlobal.DirectoryExists(LVItems.Item(0).Name) AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(ext.ToLower & ".") <> -1 Then
                            ' Opened read-only with FileShare.ReadWrite so a file another process
                            ' holds open can still be read. The Using blocks release the file
                            ' straight after its size is known.
                            Using stm As New FileStream(LVItems.Item(0).Name, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                Using img1 As Image = Image.FromStream(stm)
                                    tbarPicSize.Maximum = If(img1.Width > img1.Height, img1.Width, img1.Height)
                                End Using
                                stm.Close()
                            End Using
                        Else
                            tbarPicSize.Maximum = 2000
                        End If
                    Else
                        tbarPicSize.Maximum = If(LVIP.Img.Width > LVIP.Img.Height, LVIP.Img.Width, LVIP.Img.Height)
                    End If
                Else
                    ' When the first item is not a file, such as a folder, its path becomes the
                    ' dialog title.
                    Me.Text = LVItems.Item(0).Name()
                    tbarPicSize.Maximum = 2000
                End If

                tbarPicSize.Minimum = 1
                tbarPicSize.Value = tbarPicSize.Minimum
                ' When this changes the check state, rb_CheckedChanged moves the slider to Maximum
                ' and sets _size to 0. The explicit handler call below then sets _size to the
                ' slider value again.
                rbOriginal.Checked = True
                ' Example: three items give the caption "Resizing 3 Elements" (or its
                ' translation).
                btnOK.Text = ClsGlobal.GetLang("Resizing", "Verkleinern", Me) & " " & LVItems.Count & " " & ClsGlobal.GetLang("Elements", "Elemente", Me)
                Me.tbarPicSize_ValueChanged(Me, New System.EventArgs)
                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Show Dialog"
                ' Both results are cleared: a close by the window's button leaves the OK of an
                ' earlier run in each of them (Mono's ShowDialog keeps the form's DialogResult).
                _dlgRes = DialogResult.None : Me.DialogResult = DialogResult.None
                dlgRes = Me.ShowDialog()
                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Dialogresult: " & System.Enum.GetName((dlgRes).GetType, dlgRes)
                ' OK counts from either source because the OK click handler only records _dlgRes.
                If dlgRes = DialogResult.OK OrElse Me._dlgRes = DialogResult.OK Then
                    ' A size of 0 or the Original choice keeps every picture's dimensions. The
                    ' user is told, and _size is later set per picture.
                    If _size = 0 OrElse rbOriginal.Checked Then
                        MsgBox(ClsGlobal.GetLang("ResizeSameSize", "Die Bildgröße wird beibehalten", Me))
                        blnKeepSize = True
                    End If
                    ' The action text labels the confirmation and the grouping undo. The per-file
                    ' branches set it again for their own undo entries.
                    If optNewName.Checked Then
                        strAction = ClsGlobal.GetLang("ResizeNewName", "Verkleinern in neue Datei", Me)
                    ElseIf optFolder.Checked Then
                        strAction = ClsGlobal.GetLang("ResizeNewFolderName", "Verkleinern in Ordner", Me)
                    ElseIf optOverwrite.Checked Then
                        strAction = ClsGlobal.GetLang("ResizeOverWrite", "Verkleinern überschreiben", Me)
                    ElseIf optClipboard.Checked Then
                        strAction = ClsGlobal.GetLang("ResizeClipboard", "In Zwischenablage kopieren", Me)
                    Else
                        strAction = "Invalid Action!"
                    End If
                    intAction = clsUndo.EnumActionType.Resize
                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages show MsgBox"
                    ' The count includes folders as single items. Answering No skips the whole
                    ' run.
                    If MessageBox.Show(strAction & " " & LVItems.Count & " " & ClsGlobal.GetLang("FilesAndFolders", "Dateien und Ordner", Me), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        ClsGlobal.gStatus = "frmResizePictures.ResizeImages start Resizing"
                        ClsGlobal.gStatusProgressbar.Minimum = 0
                        ' With Count - 1 as Maximum, the last index fills the bar. A single item
                        ' gives the range 0..0.
                        ClsGlobal.gStatusProgressbar.Maximum = LVItems.Count - 1
                        ClsGlobal.gStatusProgressbar.Visible = True
                        Me.Cursor = Cursors.WaitCursor

                        ' A grouping undo is created unless the run is a single item that is
                        ' neither marked as a folder nor an existing directory. For one plain
                        ' file, undo stays Nothing, so its entry is recorded on its own.
                        If Not (LVItems.Count <= 1 AndAlso (LVItems(0).Tag Is Nothing OrElse Not DirectCast(LVItems(0).Tag, LVItemProps).isFolder) AndAlso Not Directory.Exists(LVItems(0).Name)) Then
                            undo = ClsGlobal.AddToUndo("", "", strAction, intAction, Nothing, Nothing, Nothing, True)
                        End If
                        For i As Integer = 0 To LVItems.Count - 1
                            ClsGlobal.gStatus = "frmResizePictures.ResizeImages Resizing " & LVItems.Item(i).Name
                            ' Set again on every pass because ResizeFolder reconfigures the same
                            ' progress bar for its own file count.
                            ClsGlobal.gStatusProgressbar.Maximum = LVItems.Count - 1
                            ClsGlobal.gStatusProgressbar.Value = i
                            ' Ownership flags are reset per item. The Finally block relies on them
                            ' for the last image only.
                            blnNoImgDispose = False : blnImageCreated = False
                            ext = Path.GetExtension(LVItems.Item(i).Name)
                            ' Items that are neither an existing file nor an existing directory
                            ' are skipped.
                            If IO.File.Exists(LVItems.Item(i).Name) Then
                                If ext <> "" AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(ext.ToLower & ".") <> -1 Then
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Loading ImageFromFile: " & LVItems(i).Name
                                    LVIP = LVItems.Item(i).Tag
                                    ' Source order: the item's cached image, then the viewer's
                                    ' displayed image if it shows this exact path, then a fresh
                                    ' load from disk. Only the disk load is owned and disposed
                                    ' here.
                                    If LVIP.Img IsNot Nothing Then
                                        Img = LVIP.Img
                                    Else
                                        If LVItems(i).Name = _frmViewer.PicPath Then
                                            Img = _frmViewer.UcpB.Image
                                        Else
                                            blnNoImgDispose = True
                                            Img = Image.FromFile(LVItems(i).Name)
                                        End If
                                        blnImageCreated = True
                                    End If
                                    ' Example: a 3000×2000 picture sets _size to 3000, so
                                    ' SizeImage keeps its dimensions. The field keeps the last
                                    ' picture's value after the run.
                                    If blnKeepSize Then _size = If(Img.Width > Img.Height, Img.Width, Img.Height)
                                    Dim Buffer As Drawing.Image
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Sizing Image"
                                    Buffer = clsGrafics.SizeImage(_size, Img)
                                    ' Image.FromFile keeps the file locked until the image is
                                    ' disposed, so a freshly loaded image must be released here,
                                    ' before the overwrite branch renames that same file.
                                    If blnNoImgDispose Then
                                        Img.Dispose() : Img = Nothing
                                    End If
                                    ' A file on disk is written only when the image did not come
                                    ' from the item's cache. Cached images take the list view
                                    ' branch further down.
                                    If blnImageCreated Then
                                        Try
                                            ' Cleared per file so a backup path from an earlier
                                            ' file is never recorded in this file's undo entry.
                                            BackPath = ""
                                            If optNewName.Checked Then
                                                ClsGlobal.gStatus = "frmResizePictures.ResizeImages New Name"
                                                strAction = ClsGlobal.GetLang("ResizeNewName", "Verkleinern in neue Datei", Me)
                                                intAction = clsUndo.EnumActionType.Resize
                                                ' A free numbered name next to the original; see
                                                ' GetRenamePath.
                                                psPath = GetRenamePath(LVItems.Item(i).Name)
                                            ElseIf optFolder.Checked Then
                                                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Folder "
                                                strAction = ClsGlobal.GetLang("ResizeNewFolderName", "Verkleinern in Ordner", Me)
                                                intAction = clsUndo.EnumActionType.Resize
                                                ' Only the file name is joined to the target folder,
                                                ' so single files land flat in it. Subfolder
                                                ' mirroring happens only in ResizeFolder.
                                                psPath = IO.Path.Combine(txtFolder.Text, IO.Path.GetFileName(LVItems.Item(i).Name))
                                                If File.Exists(psPath) Then
                                                    ' An alwaysyes or alwaysno answer is kept in res and
                                                    ' not asked again. res also goes ByRef into
                                                    ' ResizeFolder, so the answer holds across folders.
                                                    If res <> dlgYesNoAlways.enumYesNoAlways.alwaysyes AndAlso res <> dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                                                        If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                                        res = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), psPath))
                                                    End If
                                                    ' On Yes, the existing target is renamed to its
                                                    ' backup name in the same directory, since
                                                    ' RenameFile takes a bare name. The resized image is
                                                    ' then saved under the freed path. No or alwaysno
                                                    ' skips this file, and a plain No also ends the item
                                                    ' loop below.
                                                    If res = dlgYesNoAlways.enumYesNoAlways.Yes Or res = dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                                                        BackPath = ClsGlobal.GetBackPath(psPath)
                                                        Try
                                                            ClsGlobal.gStatus = "frmResizePictures.ResizeImages Renaming File " & psPath & " to: " & BackPath
                                                            My.Computer.FileSystem.RenameFile(psPath, IO.Path.GetFileName(BackPath))
                                                            blnOverWrite = True
                                                        Catch ex As Exception
                                                            ' An empty psPath makes the save step below skip
                                                            ' this file.
                                                            psPath = ""
                                                            MsgBox(ex.Message)
                                                        End Try
                                                    Else : psPath = ""
                                                    End If
                                                End If
                                            ElseIf optOverwrite.Checked Then
                                                ClsGlobal.gStatus = "frmResizePictures.ResizeImages OverWrite "
                                                strAction = ClsGlobal.GetLang("ResizeNewName", "Verkleinern", Me)
                                                intAction = clsUndo.EnumActionType.Resize
                                                ' The original is renamed to its backup name and the
                                                ' resized image is saved under the original path.
                                                BackPath = ClsGlobal.GetBackPath(LVItems.Item(i).Name)
                                                Try
                                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Renaming File " & LVItems.Item(i).Name & " to: " & BackPath
                                                    ClsGlobal.WaitForReadWritable(LVItems.Item(i).Name, 2000)
                                                    My.Computer.FileSystem.RenameFile(LVItems.Item(i).Name, IO.Path.GetFileName(BackPath))
                                                    ' psPath is set only after the rename succeeds. On a
                                                    ' failed rename, nothing is saved over the original.
                                                    psPath = LVItems.Item(i).Name
                                                    blnOverWrite = True
                                                Catch ex As Exception
                                                    psPath = ""
                                                    MsgBox(ex.Message)
                                                End Try
                                            ElseIf optClipboard.Checked Then
                                                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Clipboard "
                                                psPath = ""
                                                ' With several items, each resized image is parked
                                                ' in Images. When the last index reaches this
                                                ' branch, all of them are drawn onto one square
                                                ' canvas of _size by _size, and only that bitmap
                                                ' goes to the clipboard. Example: three items at 800
                                                ' give one 800×800 canvas.
                                                If LVItems.Count > 1 Then
                                                    Images(i) = Buffer
                                                    If i = LVItems.Count - 1 Then
                                                        Dim tmp As New Bitmap(_size, _size)
                                                        clsGrafics.DrawImagesToCanvas(Images, tmp)
                                                        Clipboard.SetImage(tmp)
                                                    End If
                                                Else
                                                    ' A single item goes to the clipboard directly,
                                                    ' without a canvas.
                                                    Clipboard.SetImage(Buffer)
                                                End If
                                            Else : Throw New ApplicationException("No option selected!")
                                            End If
                                            ' Only chooses the status text shown for this file.
                                            If Not blnOverWrite Then
                                                ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("CreatingResizeFile", "Erstelle neue verkleinerte Datei für ", Me) & LVItems.Item(i).Name)
                                            Else
                                                ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("ResizingFile", "Speichere verkleinerte Datei für ", Me) & LVItems.Item(i).Name)
                                            End If
                                            ClsGlobal.gStatus = "frmResizePictures.ResizeImages " & ClsGlobal.gStatusLabel.Text
                                            ' Lets the Escape key and repaints be processed
                                            ' between files.
                                            ClsGlobal.DoEvents()


                                            ' An empty psPath means clipboard mode, a declined
                                            ' overwrite or a failed rename, so nothing is saved.
                                            If psPath <> "" Then
                                                Try
                                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Saving NewImage to File " & psPath
                                                    clsGrafics.SaveImg(Buffer, psPath, tbCompr.Value)
                                                    ' Undo is recorded only after the save succeeds.
                                                    ' BackPath is empty when no backup was made.
                                                    ClsGlobal.AddToUndo(psPath, BackPath, strAction, intAction, Nothing, Nothing, undo)
                                                Catch ex As Exception
                                                    MsgBox(ex.Message)
                                                End Try
                                            End If
                                        Catch ex As Exception
                                            clsErrorHandling.HandleError(ex)
                                        Finally
                                            ' In clipboard mode Buffer is not disposed here. It
                                            ' lives on in Images, which Finally disposes, or on
                                            ' the clipboard.
                                            If Buffer IsNot Nothing AndAlso Not optClipboard.Checked Then Buffer.Dispose() : Buffer = Nothing
                                        End Try
                                    Else
                                        ClsGlobal.gStatus = "frmResizePictures.ResizeImages Not blnImageCreated "
                                        ' Nothing is written to disk here. In overwrite mode, the
                                        ' item's props take the resized buffer as its image, its
                                        ' icon index is reset so thumbnails are rebuilt, and the
                                        ' viewer reloads if it shows this item.
                                        If optOverwrite.Checked Then
                                            clsGrafics.SetLVItemProps(LVItems(i), Buffer, Buffer.Size, 0, Nothing, -1, False, False)
                                            LVItems(i).ImageIndex = -1
                                            frmMain.Listview.GetPicsForLVItem(LVItems.Item(i), False)
                                            If _frmViewer.Index = LVItems(i).Index Then _frmViewer.GetImage(LVItems(i).Name, LVItems(i), Nothing)
                                        ElseIf optFolder.Checked Then
                                            psPath = IO.Path.Combine(txtFolder.Text, IO.Path.GetFileName(LVItems.Item(i).Name))
                                            ' The resized image is inserted into the main list as
                                            ' a new item under the target path.
                                            frmMain.Listview.InsertLVItem(Buffer, False, True, True, Nothing, Nothing, psPath, False)
                                        ElseIf optNewName.Checked Then
                                            psPath = Me.GetRenamePath(LVItems.Item(i).Name)
                                            frmMain.Listview.InsertLVItem(Buffer, False, True, True, Nothing, Nothing, psPath, False)
                                        ElseIf optClipboard.Checked Then
                                            psPath = ""
                                            Clipboard.SetImage(Buffer)
                                        End If
                                    End If
                                ElseIf Path.GetExtension(LVItems.Item(i).Name).ToLower = clsGrafics.RawExtension Then
                                    Dim strSource As String = Path.ChangeExtension(LVItems.Item(i).Name, ".jpg")
                                    If optNewName.Checked Then
                                        strAction = ClsGlobal.GetLang("ResizeNewName", "Verkleinern in neue Datei", Me)
                                        intAction = clsUndo.EnumActionType.Resize
                                        psPath = GetRenamePath(strSource)
                                    ElseIf optFolder.Checked Then
                                        strAction = ClsGlobal.GetLang("ResizeNewFolderName", "Verkleinern in Ordner", Me)
                                        intAction = clsUndo.EnumActionType.Resize
                                        psPath = IO.Path.Combine(txtFolder.Text, IO.Path.GetFileName(strSource))

                                        If File.Exists(psPath) Then
                                            If res <> dlgYesNoAlways.enumYesNoAlways.alwaysyes AndAlso res <> dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                                                If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                                res = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), psPath))
                                            End If
                                            If res = dlgYesNoAlways.enumYesNoAlways.Yes Or res = dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                                                BackPath = ClsGlobal.GetBackPath(psPath)
                                                Try
                                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Renaming File " & psPath & " to: " & BackPath
                                                    My.Computer.FileSystem.RenameFile(psPath, IO.Path.GetFileName(BackPath))
                                                    blnOverWrite = True
                                                Catch ex As Exception
                                                    psPath = ""
                                                    MsgBox(ex.Message)
                                                End Try
                                            Else : psPath = ""
                                            End If
                                        End If
                                    ElseIf optOverwrite.Checked Then
                                        ' Overwrite for RAW keeps the RAW file itself. Only an
                                        ' existing sibling .jpg is backed up and replaced.
                                        psPath = strSource
                                        blnOverWrite = True
                                        strAction = ClsGlobal.GetLang("ResizeNewName", "Verkleinern", Me)
                                        intAction = clsUndo.EnumActionType.Resize
                                        If File.Exists(psPath) Then
                                            If res <> dlgYesNoAlways.enumYesNoAlways.alwaysyes AndAlso res <> dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                                                If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                                res = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), psPath))
                                            End If
                                            If res = dlgYesNoAlways.enumYesNoAlways.Yes Or res = dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                                                BackPath = ClsGlobal.GetBackPath(psPath)
                                                Try
                                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Renaming File " & psPath & " to: " & BackPath
                                                    My.Computer.FileSystem.RenameFile(psPath, IO.Path.GetFileName(BackPath))
                                                    blnOverWrite = True
                                                Catch ex As Exception
                                                    psPath = ""
                                                    MsgBox(ex.Message)
                                                End Try
                                            Else : psPath = ""
                                            End If
                                        End If
                                    ElseIf optClipboard.Checked Then
                                        ' For the clipboard, the JPEG goes to a temporary file
                                        ' that is loaded and then deleted below.
                                        psPath = ClsGlobal.getTmpFile(LVItems.Item(i).Name, ".jpg")
                                    Else : Throw New ApplicationException("No option selected!")
                                    End If
                                    If psPath <> "" Then
                                        Try
                                            ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("CreatingResizeFile", "Erstelle verkleinerte Datei für ", Me) & LVItems.Item(i).Name)
                                            ' Writes the JPEG straight to psPath, which is the
                                            ' temporary file in clipboard mode.
                                            clsGrafics.GetJPGFromRaw(LVItems.Item(i).Name, _size, psPath)

                                            If optClipboard.Checked Then
                                                If LVItems.Count > 1 Then
                                                    ' A copy is kept, so the temporary file is not locked when it is deleted.
                                                    Using tmpImg As Image = Image.FromFile(psPath)
                                                        Images(i) = New Bitmap(tmpImg)
                                                    End Using
                                                    If i = LVItems.Count - 1 Then
                                                        Dim tmp As New Bitmap(_size, _size)
                                                        clsGrafics.DrawImagesToCanvas(Images, tmp)
                                                        Clipboard.SetImage(tmp)
                                                    End If
                                                Else
                                                    Using clipImg As Image = Image.FromFile(psPath)
                                                        Clipboard.SetImage(clipImg)
                                                    End Using
                                                End If
                                                ' The temporary JPEG is removed once its pixels are
                                                ' in Images or on the clipboard.
                                                IO.File.Delete(psPath)
                                            Else
                                                ' Undo entries are recorded only in the file modes,
                                                ' after the JPEG was written.
                                                ClsGlobal.AddToUndo(psPath, BackPath, strAction, intAction, Nothing, Nothing, undo)
                                            End If
                                        Catch ex As Exception
                                            MsgBox(ex.Message)
                                        End Try
                                    End If
                                End If
                                ' Finally clears the flag even when this exit leaves it set.
                                If ClsGlobal.gBLNEsc Then Exit For
                            ElseIf ClsGlobal.DirectoryExists(LVItems.Item(i).Name) Then
                                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Call ResizeFolder"
                                ' Folders inherit the current keep-size and overwrite flags. res
                                ' and undo go ByRef, so an "always" answer or a plain No given
                                ' inside the folder carries on to the following items.
                                Me.ResizeFolder(LVItems.Item(i).Name, blnKeepSize, blnOverWrite, RootDir, chkRecursiv.Checked, res, undo)
                            End If
                            If ClsGlobal.gBLNEsc Then
                                ClsGlobal.gBLNEsc = False : Exit For
                            ElseIf res = dlgYesNoAlways.enumYesNoAlways.No Then
                                Exit For
                            End If
                        Next
                    Else
                        ClsGlobal.gStatus = "frmResizePictures.ResizeImages No was selected"
                    End If
                End If
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "frmResizePictures.ResizeImages")
            Finally
                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Finally"
                ClsGlobal.gBLNEsc = False
                ' Only an image this method loaded from disk is disposed. Cached and viewer images
                ' belong to their owners.
                If Img IsNot Nothing AndAlso blnNoImgDispose Then Img.Dispose() : Img = Nothing
                If Images IsNot Nothing Then
                    ' Disposes every parked clipboard image, including those drawn onto the
                    ' canvas.
                    For Each Img In Images
                        If Img IsNot Nothing Then Img.Dispose() : Img = Nothing
                    Next
                End If
                ' The grouping undo is committed only if it collected entries, so a cancelled or
                ' empty run adds no empty undo step.
                If undo IsNot Nothing AndAlso undo.Subitems.Count > 0 Then ClsGlobal.AddToUndo(undo, Nothing)
            End Try
            ' Reset after Finally, so the cursor returns to normal even after an error.
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Resizes one folder's files with the same modes as ResizeImages, then the subfolders when
    ''' recursive is set. RootDir is the prefix removed from each file's directory to mirror the
    ''' structure in folder mode. Example: RootDir "C:\Pics", a file in "C:\Pics\A\B" and target
    ''' "D:\Out" give "D:\Out\A\B".
    ''' </summary>
    Private Sub ResizeFolder(ByVal path As String, ByVal blnKeepSize As Boolean, ByVal blnOverWrite As Boolean, Optional ByVal RootDir As String = Nothing, Optional ByVal recursive As Boolean = False, Optional ByRef res As LibBrabeTro.dlgYesNoAlways.enumYesNoAlways = Nothing, Optional ByRef ParentUndo As clsUndo = Nothing)
        ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Start"
        Dim strAction As String
        Dim intAction As clsUndo.EnumActionType
        ' Only the top level is listed here; recursion happens explicitly at the end, after this
        ' folder's files are done.
        Dim Files() As String = Directory.GetFiles(path, "*", SearchOption.TopDirectoryOnly)
        ' One slot per file, filled only in clipboard mode. Files that are not pictures leave
        ' their slot Nothing.
        Dim Images(Files.Length - 1) As Image
        Dim BackPath As String = ""
        Dim SavePath As String
        Dim _img1 As Image
        ' Without a RootDir the parent folder is used, so "C:\Pics\A" gets RootDir "C:\Pics" and
        ' "A" itself is recreated below the target.
        If String.IsNullOrEmpty(RootDir) Then RootDir = IO.Path.GetDirectoryName(path)
        ' The comparison is case-sensitive, so the folder path must contain RootDir spelled
        ' exactly the same way.
        If path.IndexOf(RootDir) = -1 Then Throw New ApplicationException("Path is not rooted!")
        ' A trailing separator is removed so that Substring(RootDir.Length + 1) skips exactly one
        ' separator. "C:\Pics\" becomes "C:\Pics".
        If Strings.Right(RootDir, 1) = IO.Path.DirectorySeparatorChar Then RootDir = Strings.Left(RootDir, RootDir.Length - 1)
        ClsGlobal.gStatusProgressbar.Minimum = 0
        ' For an empty folder, Math.Max keeps Maximum at 0 instead of -1. The check on the next
        ' line keeps Value within range.
        ClsGlobal.gStatusProgressbar.Maximum = Math.Max(Files.Length - 1, 0)
        ClsGlobal.gStatusProgressbar.Visible = True
        For i As Integer = 0 To Files.Length - 1
            If ClsGlobal.gStatusProgressbar.Maximum >= i Then ClsGlobal.gStatusProgressbar.Value = i
            Dim ext As String = IO.Path.GetExtension(Files(i))
            ' Files matched by either backup pattern are skipped.
            If Not ClsGlobal.RegExBak.IsMatch(Files(i)) AndAlso Not ClsGlobal.RegExBakExt.IsMatch(Files(i)) Then
                If ext <> "" AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(ext.ToLower() & ".") <> -1 Then
                    ' Image.FromFile keeps the file locked until it is disposed a few lines below.
                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Loading ImageFromFile: " & Files(i) : _img1 = Image.FromFile(Files(i))
                    ' Keep-size mode: the picture's longer side becomes the target, so its
                    ' dimensions stay unchanged.
                    If blnKeepSize Then _size = If(_img1.Width > _img1.Height, _img1.Width, _img1.Height)
                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Sizing Image" : Dim _img As Image = clsGrafics.SizeImage(_size, _img1)
                    ' The loaded picture locks its file until disposed, which would block the overwrite
                    ' rename. SizeImage returns it itself when it is already _size square: a copy is kept.
                    If _img Is _img1 Then _img = New Bitmap(_img1) : clsExif.Copy(_img1, _img)
                    _img1.Dispose() : _img1 = Nothing
                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Copy Exif"
                    BackPath = ""
                    If optNewName.Checked Then
                        strAction = ClsGlobal.GetLang("ResizeNewName", "Verkleinern in neue Datei", Me)
                        intAction = clsUndo.EnumActionType.Resize
                        SavePath = GetRenamePath(Files(i))
                    ElseIf optFolder.Checked Then
                        ' Mirrors the file's position below RootDir into the target folder, as in
                        ' the example above.
                        Dim NewDir As String = IO.Path.GetDirectoryName(Files(i)).Substring(RootDir.Length + 1)
                        NewDir = IO.Path.Combine(txtFolder.Text, NewDir)
                        ' A newly created folder gets its own undo entry with no parent, separate
                        ' from the grouping undo.
                        If Not ClsGlobal.DirectoryExists(NewDir) Then
                            strAction = ClsGlobal.GetLang("CreateFolder", "Ordner erstellen", Me)
                            intAction = clsUndo.EnumActionType.Create
                            IO.Directory.CreateDirectory(NewDir)
                            ClsGlobal.AddToUndo(NewDir, "", strAction, intAction, Nothing, Nothing, Nothing)
                        End If
                        strAction = ClsGlobal.GetLang("ResizeNewFolderName", "Verkleinern in Ordner", Me)
                        intAction = clsUndo.EnumActionType.Resize
                        ' The target is the same file name inside the mirrored folder.
                        SavePath = IO.Path.Combine(NewDir, IO.Path.GetFileName(Files(i)))
                        If File.Exists(SavePath) Then
                            If res <> dlgYesNoAlways.enumYesNoAlways.alwaysyes AndAlso res <> dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                                If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                res = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), SavePath))
                            End If
                            If res = dlgYesNoAlways.enumYesNoAlways.Yes OrElse res = dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                                BackPath = ClsGlobal.GetBackPath(SavePath)
                                Try
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Renaming File " & SavePath & " to: " & BackPath
                                    My.Computer.FileSystem.RenameFile(SavePath, IO.Path.GetFileName(BackPath))
                                    blnOverWrite = True
                                Catch ex As Exception
                                    SavePath = ""
                                    MsgBox(ex.Message)
                                End Try
                            Else : SavePath = ""
                            End If
                            ' A plain No ends this folder's loop. Because res is ByRef, the
                            ' caller's loop stops too.
                            If res = dlgYesNoAlways.enumYesNoAlways.No Then Exit For
                        End If
                    ElseIf optOverwrite.Checked Then
                        strAction = ClsGlobal.GetLang("ResizeNewName", "Verkleinern", Me)
                        intAction = clsUndo.EnumActionType.Resize
                        ' The original is renamed to its backup name, and the resized image is
                        ' saved under the original path.
                        BackPath = ClsGlobal.GetBackPath(Files(i))
                        Try
                            ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Renaming File " & Files(i) & " to: " & BackPath
                            My.Computer.FileSystem.RenameFile(Files(i), IO.Path.GetFileName(BackPath))
                            SavePath = Files(i)
                            blnOverWrite = True
                        Catch ex As Exception
                            SavePath = ""
                            MsgBox(ex.Message)
                        End Try
                    ElseIf optClipboard.Checked Then
                        ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Clipboard "
                        strAction = ClsGlobal.GetLang("ResizeClipboard", "In Zwischenablage kopieren", Me)
                        intAction = clsUndo.EnumActionType.Resize
                        SavePath = ""
                        ' The count includes every file in the folder, not only pictures. A folder
                        ' with a single file sends it straight to the clipboard.
                        If Files.Length > 1 Then
                            Images(i) = _img
                        Else
                            Clipboard.SetImage(_img)
                        End If
                    Else : Throw New ApplicationException("No option selected!")
                    End If
                    If Not blnOverWrite Then
                        ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("CreatingResizeFile", "Erstelle neue verkleinerte Datei für ", Me) & Files(i))
                    Else
                        ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("ResizingFile", "Speichere verkleinerte Datei für ", Me) & Files(i))
                    End If
                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder " & ClsGlobal.gStatusLabel.Text
                    If SavePath <> "" Then
                        Try
                            ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Saving NewImage to File " & SavePath
                            ' Saved with the compression from the slider. The undo entry follows
                            ' only after a successful save.
                            clsGrafics.SaveImg(_img, SavePath, tbCompr.Value)
                            ClsGlobal.AddToUndo(SavePath, BackPath, strAction, intAction, Nothing, Nothing, ParentUndo)
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                    End If
                    ' In clipboard mode the image stays alive inside Images or on the clipboard.
                    ' The array is disposed after the loop.
                    If Not optClipboard.Checked Then _img.Dispose() : _img = Nothing

                ElseIf IO.Path.GetExtension(Files(i)).ToLower = clsGrafics.RawExtension AndAlso clsGrafics.ShowRaw Then
                    Dim SourcePath As String = IO.Path.ChangeExtension(Files(i), ".jpg")
                    If optNewName.Checked Then
                        strAction = ClsGlobal.GetLang("ResizeNewName", "Verkleinern in neue Datei", Me)
                        intAction = clsUndo.EnumActionType.Resize
                        SavePath = GetRenamePath(SourcePath)
                    ElseIf optFolder.Checked Then
                        strAction = ClsGlobal.GetLang("ResizeNewFolderName", "Verkleinern in Ordner", Me)
                        intAction = clsUndo.EnumActionType.Resize
                        ' Mirrored below the target folder like the pictures above.
                        SavePath = IO.Path.Combine(IO.Path.Combine(txtFolder.Text, IO.Path.GetDirectoryName(Files(i)).Substring(RootDir.Length + 1)), IO.Path.GetFileName(SourcePath))
                        ' Creates the mirrored folder if needed. An existing folder is left as it
                        ' is.
                        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(SavePath))
                        If File.Exists(SavePath) Then
                            If res <> dlgYesNoAlways.enumYesNoAlways.alwaysyes AndAlso res <> dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                                If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                res = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), SavePath))
                            End If
                            If res = dlgYesNoAlways.enumYesNoAlways.Yes Or res = dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                                BackPath = ClsGlobal.GetBackPath(SavePath)
                                Try
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Renaming File " & SavePath & " to: " & BackPath
                                    My.Computer.FileSystem.RenameFile(SavePath, IO.Path.GetFileName(BackPath))
                                    blnOverWrite = True
                                Catch ex As Exception
                                    SavePath = ""
                                    MsgBox(ex.Message)
                                End Try
                            Else : SavePath = ""
                            End If
                        End If
                    ElseIf optOverwrite.Checked Then
                        ' As in ResizeImages, the RAW stays. Only an existing sibling .jpg is
                        ' backed up and replaced.
                        SavePath = SourcePath
                        blnOverWrite = True
                        strAction = ClsGlobal.GetLang("ResizeNewName", "Verkleinern", Me)
                        intAction = clsUndo.EnumActionType.Resize
                        If File.Exists(SavePath) Then
                            If res <> dlgYesNoAlways.enumYesNoAlways.alwaysyes AndAlso res <> dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                                If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                res = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), SavePath))
                            End If
                            If res = dlgYesNoAlways.enumYesNoAlways.Yes Or res = dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                                BackPath = ClsGlobal.GetBackPath(SavePath)
                                Try
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Renaming File " & SavePath & " to: " & BackPath
                                    My.Computer.FileSystem.RenameFile(SavePath, IO.Path.GetFileName(BackPath))
                                    blnOverWrite = True
                                Catch ex As Exception
                                    SavePath = ""
                                    MsgBox(ex.Message)
                                End Try
                            Else : SavePath = ""
                            End If
                        End If
                    ElseIf optClipboard.Checked Then
                        ' The RAW-to-clipboard path is not offered for folders. The user is told
                        ' once for each RAW file.
                        MsgBox(ClsGlobal.GetLang("ClipbNotPossible", "Kann die Datei nicht in die Zwischenablage kopieren!", Me))
                        SavePath = ""
                        strAction = ""
                    Else : Throw New ApplicationException("No option selected!")
                    End If
                    If SavePath <> "" Then
                        Try
                            ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("CreatingResizeFile", "Erstelle verkleinerte Datei für ", Me) & Files(i))
                            ' The JPEG is written at the current _size. An undo entry is added
                            ' under the caller's grouping undo.
                            clsGrafics.GetJPGFromRaw(Files(i), _size, SavePath)
                            ClsGlobal.AddToUndo(SavePath, BackPath, strAction, intAction, Nothing, Nothing, ParentUndo)

                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try

                    End If
                End If
            End If
            ClsGlobal.DoEvents()
            ' The flag is left set so that the loop in ResizeImages ends as well.
            If ClsGlobal.gBLNEsc Then Exit For
            ' The canvas is built when the last index is reached, from whatever images Images
            ' holds. A single file went to the clipboard on its own above.
            If optClipboard.Checked AndAlso i = Files.Length - 1 AndAlso Files.Length > 1 Then
                ' The canvas is square with _size sides, just as in ResizeImages.
                Dim tmp As New Bitmap(_size, _size)
                clsGrafics.DrawImagesToCanvas(Images, tmp)
                Clipboard.SetImage(tmp)
            End If
        Next
        ' Runs after the canvas is on the clipboard. _img1 is only reused here as a scratch
        ' variable.
        If Images IsNot Nothing Then
            For Each img As Image In Images
                _img1 = img
                If _img1 IsNot Nothing Then _img1.Dispose() : _img1 = Nothing
            Next
        End If
        ' Subfolders are processed after this folder's files, with the same RootDir so deeper
        ' levels mirror their full relative path. res and ParentUndo are passed on ByRef.
        If recursive Then
            Files = Directory.GetDirectories(path)
            For i As Integer = 0 To Files.Length - 1
                Call Me.ResizeFolder(Files(i), blnKeepSize, blnOverWrite, RootDir, recursive, res, ParentUndo)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps the slider value back to a radio button. Checking a button raises rb_CheckedChanged,
    ''' which may set _size again. The preset cases are tested first, so if Maximum is 800, sliding
    ''' to 800 checks rb800, not Original.
    ''' </summary>
    Private Sub tbarPicSize_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbarPicSize.ValueChanged
        _size = tbarPicSize.Value
        Select Case _size
            Case 640 : rb640.Checked = True
            Case 800 : rb800.Checked = True
            Case 1024 : rb1024.Checked = True
            ' Reaching Maximum checks Original, whose handler then sets _size to 0, so the
            ' right-hand end of the slider means "keep size".
            Case tbarPicSize.Maximum : rbOriginal.Checked = True
            ' Any other value, such as 1200, checks Custom and appends the number to its caption.
            Case Else : rbCustom.Checked = True : rbCustom.Text = ClsGlobal.GetLang("Custom", "Custom", "general") & _size
        End Select
    End Sub

    Private Sub tbCompr_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbCompr.ValueChanged
        ' The two controls mirror each other. Assigning an equal value raises no further change
        ' event, so the pair does not loop.
        nudCompression.Value = tbCompr.Value
    End Sub
    Private Sub nudCompression_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudCompression.ValueChanged
        tbCompr.Value = nudCompression.Value
    End Sub
    ''' <summary>
    ''' Fires only when closing is not cancelled. User closes are turned into Hide in FormClosing, so
    ''' settings are saved only on shutdown or other close reasons.
    ''' </summary>
    Private Sub frmResizePictures_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' _size may be 0 when Original was chosen. Load then maps that back to the slider's
        ' Maximum.
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmResizePictures_jpgCompression", tbCompr.Value)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmResizePictures_Size", _size)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmResizePictures_Rename", txtRename.Text)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmResizePictures_Folder", txtFolder.Text)
    End Sub
    ''' <summary>
    ''' Builds a free name next to the original by adding the rename suffix and a counter that
    ''' starts at 1. Example: "C:\Pics\a.jpg" with suffix "Copy" gives "C:\Pics\aCopy1.jpg", or
    ''' "aCopy2.jpg" if the first exists.
    ''' </summary>
    Private Function GetRenamePath(ByVal Path As String) As String
        Dim filename As String = IO.Path.GetFileNameWithoutExtension(Path)
        Dim ext As String = IO.Path.GetExtension(Path)
        Dim NewPath As String
        Dim i As Integer
        Do
            i += 1
            NewPath = IO.Path.Combine(IO.Path.GetDirectoryName(Path), filename & txtRename.Text & i & ext)
        Loop While File.Exists(NewPath)
        Return NewPath
    End Function

    Private Sub frmResizePictures_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' An Escape pressed while the dialog was open is dropped, so it cannot cancel the run that
        ' follows.
        ClsGlobal.gBLNEsc = False
        ' A user close only hides the form, so one instance is reused across calls. gShutdown
        ' allows a real close. A modal close is let through: it hides the form without disposing
        ' it, and Mono enables the owner again only when the close goes on.
        If e.CloseReason = CloseReason.UserClosing And Not ClsGlobal.gShutdown And Not Me.Modal Then e.Cancel = True : Me.Hide()
    End Sub

    ''' <summary>
    ''' Restores the saved compression, size, suffix and target folder. Since user closes only hide
    ''' the form, this runs once for each instance.
    ''' </summary>
    Private Sub frmResizePictures_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tbCompr.Value = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmResizePictures_jpgCompression", clsGrafics.jpgCompression))
        ' The default is the slider's Maximum at load time, which means the original size.
        _size = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmResizePictures_Size", tbarPicSize.Maximum))
        txtRename.Text = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmResizePictures_Rename", "Copy")
        txtFolder.Text = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmResizePictures_Folder", IO.Path.Combine(frmMain.Listview.path, "Copy"))
        ' Clamping: a stored size above Maximum becomes Maximum. One below Minimum, such as the 0
        ' saved for Original, also becomes Maximum, so the form again starts on Original.
        If _size >= tbarPicSize.Maximum Then _size = tbarPicSize.Maximum
        If _size < tbarPicSize.Minimum Then _size = tbarPicSize.Maximum
        tbarPicSize.Value = _size
        ' Called explicitly because assigning an unchanged Value raises no event, yet the radio
        ' buttons must still match.
        Me.tbarPicSize_ValueChanged(sender, e)
        ' The output mode is not persisted. Every load starts in new-name mode.
        optNewName.Checked = True
        Initlang()
    End Sub

    Private Sub btnSelFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelFolder.Click
        ' Starts the browser at a "Copy" folder below the main list's path until a folder has been
        ' chosen.
        If fbdlg.SelectedPath = "" Then fbdlg.SelectedPath = IO.Path.Combine(frmMain.Listview.path, "Copy")
        If fbdlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Setting the text raises txtFolder_TextChanged, which checks the folder and may
            ' switch to folder mode.
            txtFolder.Text = fbdlg.SelectedPath
        End If
    End Sub

    Private Sub frmResizePictures_MaximizedBoundsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MaximizedBoundsChanged

    End Sub

    ''' <summary>
    ''' OK is enabled only when the chosen mode has a usable target: folder mode needs an existing
    ''' folder, new-name mode a non-empty suffix, and overwrite is always allowed. optClipboard is
    ''' not among the handled controls, so selecting it keeps the button's current state.
    ''' </summary>
    Private Sub opt_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles optNewName.CheckedChanged, optOverwrite.CheckedChanged, optFolder.CheckedChanged
        Dim rb As RadioButton = sender
        If rb.Checked Then
            If rb Is optFolder Then
                If Not ClsGlobal.DirectoryExists(txtFolder.Text) Then
                    btnOK.Enabled = False
                Else
                    btnOK.Enabled = True
                End If
            ElseIf rb Is optNewName Then
                If txtRename.Text = "" Then
                    btnOK.Enabled = False
                Else
                    btnOK.Enabled = True
                End If
            ElseIf rb Is optOverwrite Then
                btnOK.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' In folder mode, OK follows whether the typed folder exists. In any other mode, typing an
    ''' existing folder switches to folder mode and enables OK.
    ''' </summary>
    Private Sub txtFolder_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFolder.TextChanged
        If optFolder.Checked Then
            If Not ClsGlobal.DirectoryExists(txtFolder.Text) Then
                btnOK.Enabled = False
            Else
                btnOK.Enabled = True
            End If
        ElseIf ClsGlobal.DirectoryExists(txtFolder.Text) Then
            optFolder.Checked = True
            btnOK.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Only new-name mode depends on the suffix. An empty suffix disables OK there.
    ''' </summary>
    Private Sub txtRename_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRename.TextChanged
        If optNewName.Checked Then
            If txtRename.Text = "" Then
                btnOK.Enabled = False
            Else
                btnOK.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Escape sets the shared cancel flag. The resize loops check it between files after DoEvents.
    ''' </summary>
    Private Sub frmResizePictures_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then ClsGlobal.gBLNEsc = True : e.Handled = True
    End Sub

    ''' <summary>
    ''' Only records the choice. ResizeImages reads _dlgRes after ShowDialog returns.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ClsGlobal.gStatus = "frmResizePictures.btnOKCLick Start"
        _dlgRes = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Records Cancel. It replaces any OK stored earlier in the same showing.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ClsGlobal.gStatus = "frmResizePictures.btnCancelCLick Start"
        _dlgRes = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
