' Lets the user shrink a list of pictures, and folders of pictures, to a chosen longest side, then
' write each result to a renamed copy, into a target folder, over the original, or onto the
' clipboard. ResizeImages sets the track bar range from the first item and shows this form
' modally. It then reads the chosen options, asks for confirmation and walks the items, handing
' each folder to ResizeFolder, which can recurse into subfolders. The track bar, the size radio
' buttons and the _size field keep each other in step through their change handlers, so setting
' one control fires the others. Overwrite prompts share one dlgYesNoAlways answer across items and
' folders, saved files are recorded for undo, and the Escape key ends the loops through the global
' gBLNEsc flag.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Drawing.Imaging
Imports LibBrabeTro
Imports PictureListView

Public Class frmResizePictures
    Implements LibBrabeTro.IFrmLang
    ''' <summary>
    ''' Stores a non-empty language through ClsGlobal.Language before ClsGlobal.InitLang runs on
    ''' this form, so an empty argument keeps whatever language is already stored.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        If Language <> "" Then ClsGlobal.Language(True) = Language
        ClsGlobal.InitLang(Me, 0, "")
        ' The help file name is built from the argument, not from the stored language. Example: ""
        ' gives "BrabeTro.chm" and "English" gives "BrabeTroEnglish.chm".
        Me.Help.HelpNamespace = "BrabeTro" & If(Language = "Deutsch", "", Language & ".") & "chm"
    End Sub
    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
    End Sub
    ''' <summary>
    ''' Target size handed to clsGrafics.SizeImage and used as the side of the square clipboard
    ''' canvas. It follows the track bar through tbarPicSize_ValueChanged. Original can leave it at
    ''' 0 or at the bar's Maximum, and ResizeImages treats both as keeping each picture's own longer
    ''' side.
    ''' </summary>
    Private _size As Integer
    ''' <summary>
    ''' Overwrite prompt, created at the first name clash and then reused for every later clash
    ''' while this form instance lives; the answer it returns is kept by the caller, not here.
    ''' </summary>
    Private dlg As dlgYesNoAlways
    ''' <summary>
    ''' Set by btnOK_Click and btnCancel_Click and cleared before each ShowDialog; ResizeImages
    ''' accepts an OK here even when ShowDialog itself returns another result.
    ''' </summary>
    Private _dlgRes As System.Windows.Forms.DialogResult
    ''' <summary>
    ''' Viewer whose displayed picture is reused for an item with no cached image, and which is
    ''' reloaded after an overwrite. It must be assigned before ResizeImages reaches such an item,
    ''' otherwise the dereference throws and the outer handler ends the run.
    ''' </summary>
    Friend _frmViewer As frmViewer

    Public Const ClassName As String = "frmResizePictures"

    ''' <summary>
    ''' Each switch between radio buttons raises CheckedChanged twice, once for the button losing
    ''' the check and once for the one gaining it, so only the checked sender is acted on.
    ''' </summary>
    Private Sub rb_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbOriginal.CheckedChanged, rbCustom.CheckedChanged, rb1024.CheckedChanged, rb640.CheckedChanged, rb800.CheckedChanged
        Dim rb As System.Windows.Forms.RadioButton
        rb = CType(sender, System.Windows.Forms.RadioButton)
        If rb.Checked Then
            If rb.Name <> rbOriginal.Name AndAlso rb.Name <> rbCustom.Name Then
                ' Preset buttons hold their pixel count as their Text, so CInt turns a button
                ' showing 800 into 800.
                _size = CInt(rb.Text)
                ' TrackBar.Value throws ArgumentOutOfRangeException outside Minimum..Maximum, so the
                ' bar is moved only when the preset does not exceed the longer side of the first picture.
                If _size <= tbarPicSize.Maximum Then tbarPicSize.Value = _size
            ElseIf rb.Name = rbOriginal.Name Then
                ' When the bar moves, tbarPicSize_ValueChanged copies the bar value into _size.
                ' The zero below must therefore be set after this line, or Original would end with
                ' the Maximum value instead of 0.
                tbarPicSize.Value = tbarPicSize.Maximum
                _size = 0
            ElseIf rb.Name = rbCustom.Name Then
                ' Custom keeps whatever value the bar currently shows.
                _size = tbarPicSize.Value
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs the whole cycle for the given list items: it prepares and shows the dialog, confirms,
    ''' then resizes and saves. RootDir is only passed on to ResizeFolder, where it fixes the
    ''' relative subfolder under the target folder. Each image item is resized once. A failure in
    ''' one item is reported and the loop moves on, while a failure outside the item handlers ends
    ''' the run through the outer Catch.
    ''' </summary>
    Sub ResizeImages(ByVal LVItems As clsCol.clsColLVItems, ByVal RootDir As String)
        ClsGlobal.gStatus = "frmResizePictures.ResizeImages Start Resizing Count: " & LVItems.Count()
        Dim blnKeepSize As Boolean
        Dim blnOverWrite As Boolean, blnImageCreated As Boolean, blnImageResized As Boolean, YesNoRes As dlgYesNoAlways.enumYesNoAlways
        Dim strActionname As String
        Dim UndoActionType As clsUndo.EnumActionType
        Dim OldName As String = ""
        Dim aimg() As Drawing.Image, img As Drawing.Image, stmp As String, newpath As String
        Dim _Bild As Drawing.Image = Nothing
        Dim _LVProps As LVItemProps
        Dim ParentUndo As clsUndo = Nothing
        Dim frmRes As System.Windows.Forms.DialogResult

        ' One slot per item. The slots are filled only in clipboard mode, so that all resized
        ' pictures can be drawn onto one canvas after the last item. The Finally block disposes
        ' whatever ends up here.
        ReDim aimg(LVItems.Count - 1)

        ClsGlobal.gBLNEsc = True
        If LVItems IsNot Nothing Then
            If LVItems.Count = 0 Then Exit Sub
            ClsGlobal.DoEvents(0)
            ' The Escape flag stays raised while the list is checked and is cleared once there is
            ' work to do; the KeyDown handler sets it again, and the item loop stops when it sees
            ' it.
            ClsGlobal.gBLNEsc = False
            Try
                If LVItems Is Nothing OrElse LVItems.Count < 1 Then Exit Sub

                ' The bar's range comes from the first item only: its longer side when it is a
                ' measurable picture, otherwise 2000. Example: a first picture of 4000 x 3000
                ' gives Maximum 4000.
                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Getting max Size " & LVItems(0).Name
                If File.Exists(LVItems(0).Name) Then
                    _LVProps = CType(LVItems(0).Tag, LVItemProps)
                    If _LVProps.Img Is Nothing Then
                        stmp = System.IO.Path.GetExtension(LVItems(0).Name)
                        ' The extension list is searched for the lowered extension plus a trailing
                        ' dot, so ".JPG" is found as ".jpg.", while a fragment such as ".pe" is
                        ' searched as ".pe." and found nowhere. The same test recurs for every
                        ' file below.
                        If Not String.IsNullOrEmpty(stmp) AndAlso Not ClsGlobal.DirectoryExists(LVItems(0).Name) AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(stmp.ToLower & ".") <> -1 Then
                            ' The picture is opened only to read its dimensions.
                            ' FileShare.ReadWrite lets the open succeed while another handle has
                            ' the file open for writing, and both Using blocks release it before
                            ' any later rename.
                            Using stream As New System.IO.FileStream(LVItems(0).Name, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                Using srcImage As System.Drawing.Image = Drawing.Image.FromStream(CType(stream, System.IO.Stream))
                                    tbarPicSize.Maximum = If(srcImage.Width > srcImage.Height, srcImage.Width, srcImage.Height)
                                End Using
                                stream.Close()
                            End Using
                        Else
                            ' Files without a listed picture extension, raw files included, get
                            ' the fixed 2000 range.
                            tbarPicSize.Maximum = 2000
                        End If
                    Else
                        ' A picture already cached on the item is measured directly, without
                        ' touching the file.
                        tbarPicSize.Maximum = If(_LVProps.Img.Width > _LVProps.Img.Height, _LVProps.Img.Width, _LVProps.Img.Height)
                    End If
                Else
                    ' A first item that is not an existing file, such as a folder, puts its name
                    ' in the title bar and gets the fixed 2000 range.
                    Me.Text = LVItems(0).Name
                    tbarPicSize.Maximum = 2000
                End If

                ' Value is dropped to Minimum and then Original is checked, so the handlers run in
                ' a known order. rb_CheckedChanged moves the bar back to Maximum, and the direct
                ' call below leaves _size equal to Maximum with Original checked. Example: Maximum
                ' 4000 opens the dialog with _size 4000. If Maximum is exactly 640, 800 or 1024,
                ' the matching preset is checked instead.
                tbarPicSize.Minimum = 1
                tbarPicSize.Value = tbarPicSize.Minimum
                rbOriginal.Checked = True

                btnOK.Text = ClsGlobal.GetLang("Resizing", "Verkleinern", Me) & " " & CStr(LVItems.Count) & " " & ClsGlobal.GetLang("Elements", "Elemente", Me)

                tbarPicSize_ValueChanged(Me, New EventArgs)

                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Show Dialog"

                ' Both results are cleared: a close by the window's button leaves the OK of an
                ' earlier run in each of them (Mono's ShowDialog keeps the form's DialogResult).
                _dlgRes = System.Windows.Forms.DialogResult.None
                Me.DialogResult = System.Windows.Forms.DialogResult.None
                ' The dialog blocks here; every choice used below is read from the controls after
                ' it returns.
                frmRes = ShowDialog()
                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Dialogresult: " & System.Enum.GetName(frmRes.GetType, frmRes)

                ' Either source of OK is enough: the form's own result or the one recorded by
                ' btnOK_Click.
                If frmRes = System.Windows.Forms.DialogResult.OK OrElse _dlgRes = System.Windows.Forms.DialogResult.OK Then
                    ' Original can leave _size at 0 or at the bar's Maximum, depending on how the
                    ' handlers fired, so the radio button is checked as well. In both cases each
                    ' picture is later sized to its own longer side.
                    If _size = 0 OrElse rbOriginal.Checked Then
                        MsgBox(ClsGlobal.GetLang("ResizeSameSize", "Die Bildgröße wird beibehalten", Me))
                        blnKeepSize = True
                    End If
                    ' The action name labels the confirmation text and the undo group; the image
                    ' branches set it again per item.
                    If optNewName.Checked Then
                        strActionname = ClsGlobal.GetLang("ResizeNewName", "Verkleinern in neue Datei", Me)
                    ElseIf optFolder.Checked Then
                        strActionname = ClsGlobal.GetLang("ResizeNewFolderName", "Verkleinern in Ordner", Me)
                    ElseIf optOverwrite.Checked Then
                        strActionname = ClsGlobal.GetLang("ResizeOverWrite", "Verkleinern überschreiben", Me)
                    ElseIf optClipboard.Checked Then
                        strActionname = ClsGlobal.GetLang("ResizeClipboard", "In Zwischenablage kopieren", Me)

                    Else
                        ' With no option checked the confirmation still appears, and image items
                        ' then reach the "No option selected!" exceptions below.
                        strActionname = "Invalid Action!"
                    End If
                    ' Every resize result is recorded as a FileRename undo action, whichever
                    ' option produced it.
                    UndoActionType = clsUndo.EnumActionType.FileRename
                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages show MsgBox"
                    If MessageBox.Show(strActionname & " " & CStr(LVItems.Count) & " " & ClsGlobal.GetLang("FilesAndFolders", "Dateien und Ordner", Me), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        ClsGlobal.gStatus = "frmResizePictures.ResizeImages start Resizing"
                        ClsGlobal.gStatusProgressbar.Minimum = 0
                        ClsGlobal.gStatusProgressbar.Maximum = LVItems.Count() - 1
                        ClsGlobal.gStatusProgressbar.Visible = True

                        Me.Cursor = Cursors.WaitCursor
                        ' A parent undo entry groups the run unless there is exactly one item and
                        ' it is a plain file. That single file's entry is then added on its own,
                        ' because ParentUndo stays Nothing.
                        If LVItems.Count <= 1 AndAlso (LVItems(0).Tag Is Nothing OrElse DirectCast(LVItems(0).Tag, LVItemProps).isFolder = False) AndAlso Not Directory.Exists(LVItems(0).Name) Then
                        Else
                            ParentUndo = ClsGlobal.AddToUndo("", "", strActionname, UndoActionType, Nothing, Nothing, Nothing, True, Nothing, "")
                        End If
                        For iCount As Integer = 0 To LVItems.Count() - 1
                            ClsGlobal.gStatus = "frmResizePictures.ResizeImages Resizing " & LVItems(iCount).Name
                            ' The maximum is reset on every pass because ResizeFolder rescales the
                            ' same global progress bar to each folder's file count.
                            ClsGlobal.gStatusProgressbar.Maximum = LVItems.Count() - 1
                            ClsGlobal.gStatusProgressbar.Value = iCount
                            stmp = System.IO.Path.GetExtension(LVItems(iCount).Name)
                            ' Existing files are handled here; names that are not files are tried
                            ' as folders in the Else branch.
                            If File.Exists(LVItems(iCount).Name) Then

                                ' Only listed picture extensions are decoded here; raw files take
                                ' the ElseIf below, and other files are passed over.
                                If Not String.IsNullOrEmpty(stmp) AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(stmp.ToLower & ".") <> -1 Then
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Loading ImageFromFile: " & LVItems(iCount).Name
                                    ' The source picture comes from the item's cached image, else
                                    ' from the viewer's displayed image when the viewer shows this
                                    ' path, else from a fresh load from disk. Only the fresh load
                                    ' belongs to this method and is disposed after sizing; the
                                    ' other two stay with the list item and the viewer.
                                    _LVProps = CType(LVItems(iCount).Tag, LVItemProps)
                                    blnImageResized = False
                                    If _LVProps.Img IsNot Nothing Then
                                        _Bild = _LVProps.Img
                                    Else
                                        If LVItems(iCount).Name = _frmViewer.PicPath Then
                                            _Bild = _frmViewer.UcpB.Image
                                        Else
                                            blnImageResized = True
                                            _Bild = Drawing.Image.FromFile(LVItems(iCount).Name)
                                        End If
                                        ' blnImageCreated routes the item to the file-writing
                                        ' branch below instead of the list-update branch.
                                        blnImageCreated = True
                                    End If
                                    ' Keep-size mode sizes each picture to its own longer side: a
                                    ' 4000 x 3000 picture gives 4000.
                                    If blnKeepSize Then _size = If(_Bild.Width > _Bild.Height, _Bild.Width, _Bild.Height)
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Sizing Image"
                                    img = clsGrafics.SizeImage(_size, _Bild)
                                    ' Disposing right after sizing frees the file that
                                    ' Image.FromFile keeps open, so the overwrite branch can
                                    ' rename the original.
                                    If blnImageResized Then
                                        _Bild.Dispose()
                                        _Bild = Nothing
                                    End If

                                    If blnImageCreated Then
                                        Try
                                            ' OldName stays empty unless an existing file is moved
                                            ' to a backup name; it is then handed to AddToUndo
                                            ' together with the new path.
                                            OldName = ""
                                            If optNewName.Checked Then
                                                ClsGlobal.gStatus = "frmResizePictures.ResizeImages New Name"
                                                strActionname = ClsGlobal.GetLang("ResizeNewName", "Verkleinern in neue Datei", Me)
                                                UndoActionType = clsUndo.EnumActionType.FileRename
                                                ''new path
                                                newpath = GetRenamePath(LVItems(iCount).Name)

                                            ElseIf optFolder.Checked Then
                                                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Folder "
                                                strActionname = ClsGlobal.GetLang("ResizeNewFolderName", "Verkleinern in Ordner", Me)
                                                UndoActionType = clsUndo.EnumActionType.FileRename
                                                ''new path
                                                newpath = Path.Combine(txtFolder.Text, Path.GetFileName(LVItems(iCount).Name))
                                                ' A clash in the target folder is resolved with the
                                                ' shared answer. YesToAll and NoToAll are reused
                                                ' without asking; anything else asks again. Yes
                                                ' moves the existing file to the name from
                                                ' ClsGlobal.GetBackPath in the same folder, since
                                                ' RenameFile takes only a file name. No, NoToAll,
                                                ' Cancel or a failed rename clear newpath, so
                                                ' nothing is saved for this item.
                                                If File.Exists(newpath) Then
                                                    If YesNoRes <> dlgYesNoAlways.enumYesNoAlways.YesToAll AndAlso YesNoRes <> dlgYesNoAlways.enumYesNoAlways.NoToAll Then
                                                        If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                                        YesNoRes = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), newpath))
                                                    End If
                                                    If YesNoRes = dlgYesNoAlways.enumYesNoAlways.YesToAll Or YesNoRes = dlgYesNoAlways.enumYesNoAlways.Yes Then
                                                        OldName = ClsGlobal.GetBackPath(newpath)
                                                        Try
                                                            ClsGlobal.gStatus = "frmResizePictures.ResizeImages Renaming File " & newpath & " to: " & OldName
                                                            My.Computer.FileSystem.RenameFile(newpath, System.IO.Path.GetFileName(OldName))
                                                            blnOverWrite = True
                                                        Catch ex As Exception
                                                            newpath = ""
                                                            MsgBox(ex.Message)
                                                        End Try
                                                    Else
                                                        newpath = ""
                                                    End If
                                                End If
                                            ElseIf optOverwrite.Checked Then
                                                ClsGlobal.gStatus = "frmResizePictures.ResizeImages OverWrite "
                                                strActionname = ClsGlobal.GetLang("ResizeNewName", "Verkleinern", Me)
                                                UndoActionType = clsUndo.EnumActionType.FileRename
                                                ' Overwrite keeps the original by renaming it to its
                                                ' backup name first and then saving the resized
                                                ' picture under the original path.
                                                ' WaitForReadWritable is called with a limit of 2000
                                                ' before the rename.
                                                OldName = ClsGlobal.GetBackPath(LVItems(iCount).Name)

                                                Try
                                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Renaming File " & LVItems(iCount).Name & " to: " & OldName
                                                    ClsGlobal.WaitForReadWritable(LVItems(iCount).Name, 2000)
                                                    My.Computer.FileSystem.RenameFile(LVItems(iCount).Name, System.IO.Path.GetFileName(OldName))
                                                    newpath = LVItems(iCount).Name
                                                    blnOverWrite = True
                                                Catch ex As Exception
                                                    newpath = ""
                                                    MsgBox(ex.Message)
                                                End Try

                                            ElseIf optClipboard.Checked Then
                                                ClsGlobal.gStatus = "frmResizePictures.ResizeImages Clipboard "
                                                ' Nothing is saved in clipboard mode. With several
                                                ' items, each resized picture is parked in aimg, and
                                                ' at the last index all of them are drawn onto one
                                                ' canvas that goes to the clipboard. A single item
                                                ' goes straight to the clipboard.
                                                newpath = ""
                                                If LVItems.Count > 1 Then
                                                    aimg(iCount) = img
                                                    If iCount = LVItems.Count - 1 Then
                                                        Dim bmpAllPictures As Drawing.Image
                                                        ' The canvas is square with side _size, so three
                                                        ' items at 800 share one 800 x 800 bitmap. In
                                                        ' keep-size mode _size is then the last picture's
                                                        ' longer side.
                                                        Dim zRectCrop As New Bitmap(_size, _size)
                                                        bmpAllPictures = zRectCrop
                                                        clsGrafics.DrawImagesToCanvas(aimg, bmpAllPictures, False)
                                                        Clipboard.SetImage(zRectCrop)
                                                    End If
                                                Else
                                                    Clipboard.SetImage(img)
                                                End If
                                            Else
                                                Throw New ApplicationException("No option selected!")
                                            End If
                                            ' blnOverWrite only picks the wording of the status
                                            ' label.
                                            If Not blnOverWrite Then
                                                ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("CreatingResizeFile", "Erstelle neue verkleinerte Datei für ", Me) & LVItems(iCount).Name)
                                            Else
                                                ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("ResizingFile", "Speichere verkleinerte Datei für ", Me) & LVItems(iCount).Name)
                                            End If
                                            ClsGlobal.gStatus = "frmResizePictures.ResizeImages " & ClsGlobal.gStatusLabel.Text
                                            ' DoEvents lets the status label repaint and lets
                                            ' queued input such as Escape be handled before the
                                            ' save.
                                            ClsGlobal.DoEvents(0)
                                            ' An empty newpath means the item was skipped or went
                                            ' to the clipboard. A failed save is reported and the
                                            ' loop moves on; the undo entry, pairing the written
                                            ' path with any backup name, is added only after a
                                            ' successful save.
                                            If newpath <> "" Then
                                                Try
                                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Saving NewImage to File " & newpath
                                                    clsGrafics.SaveImg(img, newpath, CInt(tbCompr.Value))
                                                    ClsGlobal.AddToUndo(newpath, OldName, strActionname, UndoActionType, Nothing, Nothing, ParentUndo, False, Nothing, "")
                                                Catch ex As Exception
                                                    MsgBox(ex.Message)
                                                End Try
                                            End If
                                        Catch exec As Exception
                                            ' Any other failure for this item goes to the shared
                                            ' error handler, and the loop continues with the next
                                            ' item.
                                            clsErrorHandling.HandleError(exec, "")
                                        Finally
                                            ' In clipboard mode img is kept, because aimg or the
                                            ' clipboard still refers to it; the outer Finally
                                            ' disposes the aimg entries.
                                            If (img IsNot Nothing) AndAlso Not optClipboard.Checked Then
                                                img.Dispose()
                                                img = Nothing
                                            End If
                                        End Try
                                    Else
                                        ' In this branch the method writes no file: the resized
                                        ' picture goes onto the list item or into a new list entry
                                        ' instead.
                                        ClsGlobal.gStatus = "frmResizePictures.ResizeImages Not blnImageCreated "
                                        If optOverwrite.Checked Then
                                            ' Overwrite replaces the cached picture on the item,
                                            ' resets ImageIndex to -1 and has the main list fetch
                                            ' the item's pictures again. The viewer reloads only
                                            ' when it shows this same item.
                                            clsGrafics.SetLVItemProps(LVItems(iCount), img, img.Size, 0, Nothing, -1, False, False)
                                            LVItems(iCount).ImageIndex = -1
                                            My.Forms.frmMain.Listview.GetPicsForLVItem(LVItems(iCount), False)
                                            If _frmViewer.Index = LVItems(iCount).Index Then
                                                _frmViewer.GetImage(LVItems(iCount).Name, LVItems(iCount), Nothing)
                                            End If
                                        ElseIf optFolder.Checked Then
                                            newpath = System.IO.Path.Combine(txtFolder.Text, Path.GetFileName(LVItems(iCount).Name))
                                            ' The new list entry carries the path the copy would
                                            ' have in the target folder.
                                            My.Forms.frmMain.Listview.InsertLVItem(img, False, True, True, Nothing, Nothing, newpath, False)
                                        ElseIf optNewName.Checked Then
                                            newpath = GetRenamePath(LVItems(iCount).Name)
                                            My.Forms.frmMain.Listview.InsertLVItem(img, False, True, True, Nothing, Nothing, newpath, False)
                                        ElseIf optClipboard.Checked Then
                                            newpath = ""
                                            Clipboard.SetImage(img)
                                        End If
                                    End If
                                ElseIf System.IO.Path.GetExtension(LVItems(iCount).Name).ToLower = clsGrafics.RawExtension Then
                                    'Raw Case
                                    Dim RawFileName As String
                                    ' Raw files are not decoded here. clsGrafics.GetJPGFromRaw
                                    ' receives _size and a target path, and every target name
                                    ' takes the raw file's name with a .jpg extension, so IMG_1
                                    ' with the raw extension becomes IMG_1.jpg.
                                    RawFileName = Path.ChangeExtension(LVItems(iCount).Name, ".jpg")
                                    If optNewName.Checked Then
                                        strActionname = ClsGlobal.GetLang("ResizeNewName", "Verkleinern in neue Datei", Me)
                                        UndoActionType = clsUndo.EnumActionType.FileRename
                                        ''new path
                                        newpath = GetRenamePath(RawFileName)
                                    ElseIf optFolder.Checked Then
                                        strActionname = ClsGlobal.GetLang("ResizeNewFolderName", "Verkleinern in Ordner", Me)
                                        UndoActionType = clsUndo.EnumActionType.FileRename
                                        newpath = Path.Combine(txtFolder.Text, Path.GetFileName(RawFileName))
                                        If File.Exists(newpath) Then
                                            If YesNoRes <> dlgYesNoAlways.enumYesNoAlways.YesToAll AndAlso YesNoRes <> dlgYesNoAlways.enumYesNoAlways.NoToAll Then
                                                If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                                YesNoRes = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), newpath))
                                            End If
                                            If YesNoRes = dlgYesNoAlways.enumYesNoAlways.YesToAll Or YesNoRes = dlgYesNoAlways.enumYesNoAlways.Yes Then
                                                OldName = ClsGlobal.GetBackPath(newpath)
                                                Try
                                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Renaming File " & newpath & " to: " & OldName
                                                    My.Computer.FileSystem.RenameFile(newpath, System.IO.Path.GetFileName(OldName))
                                                    blnOverWrite = True
                                                Catch ex As Exception
                                                    newpath = ""
                                                    MsgBox(ex.Message)
                                                End Try
                                            Else
                                                newpath = ""
                                            End If
                                        End If
                                    ElseIf optOverwrite.Checked Then
                                        ' Overwrite leaves the raw file itself in place and writes
                                        ' the JPEG beside it; only an existing JPEG of that name
                                        ' is moved to a backup, after the usual prompt.
                                        newpath = RawFileName
                                        blnOverWrite = True
                                        strActionname = ClsGlobal.GetLang("ResizeNewName", "Verkleinern", Me)
                                        UndoActionType = clsUndo.EnumActionType.FileRename
                                        If File.Exists(newpath) Then
                                            If YesNoRes <> dlgYesNoAlways.enumYesNoAlways.YesToAll AndAlso YesNoRes <> dlgYesNoAlways.enumYesNoAlways.NoToAll Then
                                                If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                                YesNoRes = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), newpath))
                                            End If
                                            If YesNoRes = dlgYesNoAlways.enumYesNoAlways.YesToAll Or YesNoRes = dlgYesNoAlways.enumYesNoAlways.Yes Then
                                                OldName = ClsGlobal.GetBackPath(newpath)
                                                Try
                                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Renaming File " & newpath & " to: " & OldName
                                                    My.Computer.FileSystem.RenameFile(newpath, System.IO.Path.GetFileName(OldName))
                                                    blnOverWrite = True
                                                Catch ex As Exception
                                                    newpath = ""
                                                    MsgBox(ex.Message)
                                                End Try
                                            Else
                                                newpath = ""
                                            End If

                                        End If
                                    ElseIf optClipboard.Checked Then
                                        ' Clipboard mode renders into a temporary JPEG that is
                                        ' loaded, copied and deleted below.
                                        newpath = ClsGlobal.getTmpFile(LVItems(iCount).Name, ".jpg", "", False)
                                    Else
                                        Throw New ApplicationException("No option selected!")
                                    End If


                                    If Not String.IsNullOrEmpty(newpath) Then

                                        Try
                                            ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("CreatingResizeFile", "Erstelle verkleinerte Datei für ", Me) & LVItems(iCount).Name)
                                            clsGrafics.GetJPGFromRaw(LVItems(iCount).Name, _size, newpath)
                                            If optClipboard.Checked Then
                                                If LVItems.Count > 1 Then
                                                    ' The loaded file is copied into a new Bitmap inside
                                                    ' the Using block, so the file handle is released
                                                    ' before File.Delete; aimg keeps the copy.
                                                    Using imgRaw As Drawing.Image = Drawing.Image.FromFile(newpath)
                                                        aimg(iCount) = New Bitmap(imgRaw)
                                                    End Using
                                                    ' As with decoded pictures, the last index draws all
                                                    ' collected pictures onto one _size x _size canvas.
                                                    If iCount = LVItems.Count - 1 Then
                                                        Dim bmpAllRaw As New Bitmap(_size, _size)
                                                        Dim imgCanvas As Drawing.Image = bmpAllRaw
                                                        clsGrafics.DrawImagesToCanvas(aimg, imgCanvas, False)
                                                        Clipboard.SetImage(bmpAllRaw)
                                                    End If
                                                Else
                                                    Using imgClip As Drawing.Image = Drawing.Image.FromFile(newpath)
                                                        Clipboard.SetImage(imgClip)
                                                    End Using
                                                End If
                                                File.Delete(newpath)
                                            Else
                                                ' Only results that are not for the clipboard get an
                                                ' undo entry, paired with any backup name from a
                                                ' clash.
                                                ClsGlobal.AddToUndo(newpath, OldName, strActionname, UndoActionType, Nothing, Nothing, ParentUndo, False, Nothing, "")
                                            End If
                                        Catch exa As Exception
                                            MsgBox(exa.Message)
                                        End Try
                                    End If
                                End If

                                ' Escape ends the item loop right after a file; the check below
                                ' covers folders as well and clears the flag.
                                If ClsGlobal.gBLNEsc Then Exit For
                            Else
                                ' An existing folder is handed to ResizeFolder. YesNoRes and
                                ' ParentUndo go by reference, so an "all" answer and the undo
                                ' group carry over between folders and the items that follow.
                                ' blnOverWrite goes by value.
                                If ClsGlobal.DirectoryExists(LVItems(iCount).Name) Then
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeImages Call ResizeFolder"
                                    ResizeFolder(LVItems(iCount).Name, blnKeepSize, blnOverWrite, RootDir, chkRecursiv.Checked, YesNoRes, ParentUndo)
                                End If
                            End If
                            If ClsGlobal.gBLNEsc Then
                                ClsGlobal.gBLNEsc = False
                                Exit For
                            End If
                            ' Cancel from the overwrite prompt ends the run after the current
                            ' item; that item was already skipped, because Cancel is not a Yes
                            ' answer.
                            If YesNoRes = dlgYesNoAlways.enumYesNoAlways.Cancel Then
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
                ' A picture loaded from disk is still open here only if an exception struck
                ' between loading and the dispose after sizing.
                If _Bild IsNot Nothing Then
                    If blnImageResized Then
                        _Bild.Dispose()
                        _Bild = Nothing
                    End If
                End If
                ' The clipboard pictures are released only after the canvas drawn from them has
                ' been placed on the clipboard.
                If aimg IsNot Nothing Then
                    For Each _Bild In aimg
                        If _Bild IsNot Nothing Then
                            _Bild.Dispose()
                            _Bild = Nothing
                        End If
                    Next
                End If
                ' The parent entry joins the undo list only when at least one child was recorded,
                ' so a run that saved nothing leaves no empty group.
                If ParentUndo IsNot Nothing AndAlso ParentUndo.Subitems.Count > 0 Then ClsGlobal.AddToUndo(ParentUndo, Nothing)
            End Try
            ' The cursor is reset outside the Try, so it also runs after an error handled by the
            ' outer Catch.
            Me.Cursor = Cursors.Default
        End If
    End Sub
    ''' <summary>
    ''' Resizes the picture and raw files directly inside sPath with the options set on this form
    ''' and, when recursive is set, repeats for each subfolder with the same RootDir. blnKeepSize
    ''' and blnOverWrite come from the caller. res and ParentUndo are ByRef, so prompt answers and
    ''' the undo group flow back to ResizeImages.
    ''' </summary>
    Private Sub ResizeFolder(ByVal sPath As String, ByVal blnKeepSize As Boolean, ByVal blnOverWrite As Boolean, Optional ByVal RootDir As String = Nothing, Optional ByVal recursive As Boolean = False, Optional ByRef res As dlgYesNoAlways.enumYesNoAlways = Nothing, Optional ByRef ParentUndo As clsUndo = Nothing)
        ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Start"
        Dim strActionname As String
        Dim UndoActionType As clsUndo.EnumActionType
        ' Only the top level is listed here; subfolders are reached by the recursion at the end.
        ' ary holds one slot per file for clipboard mode.
        Dim files() As String = Directory.GetFiles(sPath, "*", SearchOption.TopDirectoryOnly)
        Dim ary(files.Length - 1) As Drawing.Image
        Dim img As Drawing.Image, newImagefile As String, stmp As String
        Dim OldName As String = ""
        ' RootDir defaults to the parent of sPath, so in folder mode the copies land in a
        ' subfolder of the target folder named like sPath.
        If String.IsNullOrEmpty(RootDir) Then RootDir = Path.GetDirectoryName(sPath)
        ' sPath must contain RootDir; the relative part is later cut off by length, on the
        ' assumption that RootDir is its leading part.
        If sPath.IndexOf(RootDir) = -1 Then Throw New ApplicationException("Path is not rooted!")
        ' A trailing separator is removed so that Substring(RootDir.Length + 1) skips exactly one
        ' separator. Example: C:\Pics\ becomes C:\Pics, and a file in C:\Pics\A\B yields the
        ' relative folder A\B. Folder mode needs each file's folder to lie strictly below RootDir,
        ' since a file directly in RootDir makes that Substring throw.
        If Microsoft.VisualBasic.Right(RootDir, 1) = Path.DirectorySeparatorChar Then RootDir = Microsoft.VisualBasic.Left(RootDir, RootDir.Length - 1)

        ClsGlobal.gStatusProgressbar.Minimum = 0
        ' Math.Max keeps the maximum at 0 for an empty folder instead of -1, and the guard in the
        ' loop never sets Value above the maximum.
        ClsGlobal.gStatusProgressbar.Maximum = Math.Max(files.Length - 1, 0)
        ClsGlobal.gStatusProgressbar.Visible = True

        For iCount As Integer = 0 To files.Length - 1

            If ClsGlobal.gStatusProgressbar.Maximum >= iCount Then ClsGlobal.gStatusProgressbar.Value = iCount

            stmp = Path.GetExtension(files(iCount))
            ' Files matched by either of the two ClsGlobal backup patterns are passed over.
            If Not ClsGlobal.RegExBak.IsMatch(files(iCount)) AndAlso Not ClsGlobal.RegExBakExt.IsMatch(files(iCount)) Then
                If Not String.IsNullOrEmpty(stmp) AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(stmp.ToLower & ".") <> -1 Then
                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Loading ImageFromFile: " & files(iCount)
                    ' Image.FromFile keeps the file open until disposal, which is why img is
                    ' disposed before the overwrite rename below.
                    img = Drawing.Image.FromFile(files(iCount))
                    ' Keep-size mode uses this file's longer side. The value stays in the shared
                    ' _size field, so it also sets the side of the clipboard canvas.
                    If blnKeepSize Then _size = If(img.Width > img.Height, img.Width, img.Height)
                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Sizing Image"
                    Dim imgNew As Drawing.Image = clsGrafics.SizeImage(_size, img)
                    ' SizeImage returns img itself when it is already _size square, so a copy is
                    ' kept before img is disposed, which frees the file for the overwrite rename.
                    If imgNew Is img Then imgNew = New Bitmap(img) : clsExif.Copy(img, imgNew)
                    img.Dispose()
                    img = Nothing

                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Copy Exif"
                    OldName = ""
                    If optNewName.Checked Then
                        strActionname = ClsGlobal.GetLang("ResizeNewName", "Verkleinern in neue Datei", Me)
                        UndoActionType = clsUndo.EnumActionType.FileRename
                        ''new path
                        newImagefile = GetRenamePath(files(iCount))
                    ElseIf optFolder.Checked Then
                        ' The file's folder relative to RootDir is recreated under the target
                        ' folder. Creating it is recorded as its own CreateFolder undo entry with
                        ' no parent, apart from the resize group.
                        Dim folder As String = Path.GetDirectoryName(files(iCount)).Substring(RootDir.Length + 1)
                        folder = Path.Combine(txtFolder.Text, folder)
                        If Not ClsGlobal.DirectoryExists(folder) Then
                            strActionname = ClsGlobal.GetLang("CreateFolder", "Ordner erstellen", Me)
                            UndoActionType = clsUndo.EnumActionType.CreateFolder
                            System.IO.Directory.CreateDirectory(folder)
                            ClsGlobal.AddToUndo(folder, "", strActionname, UndoActionType, Nothing, Nothing, Nothing, False, Nothing, "")
                        End If
                        strActionname = ClsGlobal.GetLang("ResizeNewFolderName", "Verkleinern in Ordner", Me)
                        UndoActionType = clsUndo.EnumActionType.FileRename
                        ''new path
                        newImagefile = Path.Combine(folder, Path.GetFileName(files(iCount)))
                        ' Clashes are handled as in ResizeImages, but the answer is the ByRef res,
                        ' so it is shared with the caller and with later folders. Cancel also ends
                        ' this folder's loop at once.
                        If File.Exists(newImagefile) Then
                            If res <> dlgYesNoAlways.enumYesNoAlways.YesToAll AndAlso res <> dlgYesNoAlways.enumYesNoAlways.NoToAll Then
                                If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                res = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), newImagefile))
                            End If
                            If res = dlgYesNoAlways.enumYesNoAlways.YesToAll OrElse res = dlgYesNoAlways.enumYesNoAlways.Yes Then
                                OldName = ClsGlobal.GetBackPath(newImagefile)
                                Try
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Renaming File " & newImagefile & " to: " & OldName
                                    My.Computer.FileSystem.RenameFile(newImagefile, System.IO.Path.GetFileName(OldName))
                                    blnOverWrite = True
                                Catch ex As Exception
                                    newImagefile = ""
                                    MsgBox(ex.Message)
                                End Try
                            Else
                                newImagefile = ""
                            End If
                            If res = dlgYesNoAlways.enumYesNoAlways.Cancel Then
                                Exit For
                            End If
                        End If
                    ElseIf optOverwrite.Checked Then
                        strActionname = ClsGlobal.GetLang("ResizeNewName", "Verkleinern", Me)
                        UndoActionType = clsUndo.EnumActionType.FileRename
                        ' Overwrite moves the original to its backup name and saves the resized
                        ' copy under the original path; img is already disposed, so the file is
                        ' free for the rename.
                        OldName = ClsGlobal.GetBackPath(files(iCount))

                        Try
                            ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Renaming File " & files(iCount) & " to: " & OldName
                            My.Computer.FileSystem.RenameFile(files(iCount), System.IO.Path.GetFileName(OldName))
                            newImagefile = files(iCount)
                            blnOverWrite = True
                        Catch ex As Exception
                            newImagefile = ""
                            MsgBox(ex.Message)
                        End Try
                    ElseIf optClipboard.Checked Then
                        ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Clipboard "
                        strActionname = ClsGlobal.GetLang("ResizeClipboard", "In Zwischenablage kopieren", Me)
                        UndoActionType = clsUndo.EnumActionType.FileRename
                        newImagefile = ""
                        ' With more than one file, the resized picture is parked in ary for the
                        ' sheet built at the last index; a lone file goes straight to the
                        ' clipboard.
                        If files.Length > 1 Then
                            ary(iCount) = imgNew
                        Else
                            Clipboard.SetImage(imgNew)
                        End If
                    Else
                        Throw New ApplicationException("No option selected!")
                    End If
                    If Not blnOverWrite Then
                        ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("CreatingResizeFile", "Erstelle neue verkleinerte Datei für ", Me) & files(iCount))
                    Else
                        ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("ResizingFile", "Speichere verkleinerte Datei für ", Me) & files(iCount))
                    End If
                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder " & ClsGlobal.gStatusLabel.Text
                    ' A failed save is reported and the loop goes on; the undo entry is added only
                    ' after a successful save.
                    If newImagefile <> "" Then
                        Try
                            ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Saving NewImage to File " & newImagefile
                            clsGrafics.SaveImg(imgNew, newImagefile, CInt(tbCompr.Value))
                            ClsGlobal.AddToUndo(newImagefile, OldName, strActionname, UndoActionType, Nothing, Nothing, ParentUndo, False, Nothing, "")
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                    End If
                    ' Clipboard pictures stay alive because ary refers to them; they are disposed
                    ' after the loop.
                    If Not optClipboard.Checked Then
                        imgNew.Dispose()
                        imgNew = Nothing
                    End If

                ElseIf System.IO.Path.GetExtension(files(iCount)).ToLower = clsGrafics.RawExtension AndAlso clsGrafics.ShowRaw Then
                    Dim Rawfilename As String
                    ' Raw files are handled here only when clsGrafics.ShowRaw is set; the JPEG
                    ' made from them takes the raw file's name with a .jpg extension.
                    Rawfilename = System.IO.Path.ChangeExtension(files(iCount), ".jpg")
                    'raw Case
                    If optNewName.Checked Then
                        strActionname = ClsGlobal.GetLang("ResizeNewName", "Verkleinern in neue Datei", Me)
                        UndoActionType = clsUndo.EnumActionType.FileRename
                        ''new path
                        newImagefile = GetRenamePath(Rawfilename)
                    ElseIf optFolder.Checked Then
                        ' Raw results go straight into the target folder, without the relative
                        ' subfolder used for picture files.
                        strActionname = ClsGlobal.GetLang("ResizeNewFolderName", "Verkleinern in Ordner", Me)
                        UndoActionType = clsUndo.EnumActionType.FileRename
                        ''new path
                        newImagefile = Path.Combine(txtFolder.Text, Path.GetFileName(Rawfilename))
                        If File.Exists(newImagefile) Then
                            If res <> dlgYesNoAlways.enumYesNoAlways.YesToAll AndAlso res <> dlgYesNoAlways.enumYesNoAlways.NoToAll Then
                                If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                res = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), newImagefile))
                            End If
                            If res = dlgYesNoAlways.enumYesNoAlways.YesToAll Or res = dlgYesNoAlways.enumYesNoAlways.Yes Then
                                OldName = ClsGlobal.GetBackPath(newImagefile)
                                Try
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Renaming File " & newImagefile & " to: " & OldName
                                    My.Computer.FileSystem.RenameFile(newImagefile, System.IO.Path.GetFileName(OldName))
                                    blnOverWrite = True
                                Catch ex As Exception
                                    newImagefile = ""
                                    MsgBox(ex.Message)
                                End Try
                            Else
                                newImagefile = ""
                            End If
                        End If
                    ElseIf optOverwrite.Checked Then
                        ' The raw file stays; only an existing JPEG of the same name is moved to a
                        ' backup, after the prompt.
                        newImagefile = Rawfilename
                        blnOverWrite = True
                        strActionname = ClsGlobal.GetLang("ResizeNewName", "Verkleinern", Me)
                        UndoActionType = clsUndo.EnumActionType.FileRename
                        If File.Exists(newImagefile) Then
                            If res <> dlgYesNoAlways.enumYesNoAlways.YesToAll AndAlso res <> dlgYesNoAlways.enumYesNoAlways.NoToAll Then
                                If dlg Is Nothing Then dlg = New dlgYesNoAlways
                                res = dlg.Alert(String.Format(ClsGlobal.GetLang("Overwrite", "Soll ich die Datei {0} überschreiben?", "general"), newImagefile))
                            End If
                            If res = dlgYesNoAlways.enumYesNoAlways.YesToAll Or res = dlgYesNoAlways.enumYesNoAlways.Yes Then
                                OldName = ClsGlobal.GetBackPath(newImagefile)
                                Try
                                    ClsGlobal.gStatus = "frmResizePictures.ResizeFolder Renaming File " & newImagefile & " to: " & OldName
                                    My.Computer.FileSystem.RenameFile(newImagefile, System.IO.Path.GetFileName(OldName))
                                    blnOverWrite = True
                                Catch ex As Exception
                                    newImagefile = ""
                                    MsgBox(ex.Message)
                                End Try
                            Else
                                newImagefile = ""
                            End If
                        End If
                    ElseIf optClipboard.Checked Then
                        ' From a folder, raw files cannot go to the clipboard; the message appears
                        ' once per raw file and nothing is written.
                        MsgBox(ClsGlobal.GetLang("ClipbNotPossible", "Kann die Datei nicht in die Zwischenablage kopieren!", Me))
                        newImagefile = ""
                        strActionname = ""
                    Else
                        Throw New ApplicationException("No option selected!")
                    End If


                    If Not String.IsNullOrEmpty(newImagefile) Then
                        Try
                            ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("CreatingResizeFile", "Erstelle verkleinerte Datei für ", Me) & files(iCount))
                            ' The undo entry follows only if GetJPGFromRaw returns without an
                            ' exception.
                            clsGrafics.GetJPGFromRaw(files(iCount), _size, newImagefile)
                            ClsGlobal.AddToUndo(newImagefile, OldName, strActionname, UndoActionType, Nothing, Nothing, ParentUndo, False, Nothing, "")
                        Catch exa As Exception
                            MsgBox(exa.Message)
                        End Try
                    End If
                End If
            End If
            ' DoEvents after every file keeps the form responsive and lets Escape set gBLNEsc,
            ' which ends this folder's loop.
            ClsGlobal.DoEvents(0)
            If ClsGlobal.gBLNEsc Then
                Exit For
            End If
            ' This runs at the last file index of a folder with more than one file only, so each
            ' folder call replaces the clipboard. After recursion the clipboard holds the sheet of
            ' the last folder processed.
            If optClipboard.Checked AndAlso iCount = files.Length - 1 AndAlso files.Length > 1 Then
                Dim bmpAllPictures As Drawing.Image
                Dim zRectCrop As New Bitmap(_size, _size)
                bmpAllPictures = zRectCrop
                clsGrafics.DrawImagesToCanvas(ary, bmpAllPictures, False)
                Clipboard.SetImage(zRectCrop)
            End If
        Next

        ' The parked clipboard pictures are released only after the sheet has been set on the
        ' clipboard.
        If ary IsNot Nothing Then
            For Each img In ary
                If img IsNot Nothing Then
                    img.Dispose()
                    img = Nothing
                End If
            Next
        End If

        ' Each subfolder is processed with the same RootDir, so the relative path grows by one
        ' level per recursion and the target tree mirrors the source tree below RootDir.
        If recursive Then
            files = Directory.GetDirectories(sPath)
            For z As Integer = 0 To files.Length - 1
                ResizeFolder(files(z), blnKeepSize, blnOverWrite, RootDir, recursive, res, ParentUndo)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the bar value into _size and checks the matching radio button. Presets are tested
    ''' before Maximum, so a first picture whose longer side is exactly 800 shows the 800 preset
    ''' rather than Original. Checking a button raises rb_CheckedChanged, which can write _size
    ''' again: Original sets it to 0 when it becomes checked from here.
    ''' </summary>
    Private Sub tbarPicSize_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbarPicSize.ValueChanged
        _size = tbarPicSize.Value
        Select Case _size
            Case 640
                rb640.Checked = True
            Case 800
                rb800.Checked = True
            Case 1024
                rb1024.Checked = True
            Case tbarPicSize.Maximum
                rbOriginal.Checked = True
            Case Else
                rbCustom.Checked = True
                ' Example: a bar value of 1500 shows the localized "Custom" text followed directly
                ' by 1500.
                rbCustom.Text = ClsGlobal.GetLang("Custom", "Custom", "general") & _size
        End Select
    End Sub

    ''' <summary>
    ''' The two compression controls mirror each other. The echo stops because giving a control the
    ''' value it already holds raises no further ValueChanged.
    ''' </summary>
    Private Sub tbCompr_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbCompr.ValueChanged
        nudCompression.Value = tbCompr.Value
    End Sub

    Private Sub nudCompression_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudCompression.ValueChanged
        tbCompr.Value = CInt(nudCompression.Value)
    End Sub

    ''' <summary>
    ''' Settings are written only when the form really closes. A user close while the program runs
    ''' is turned into Hide by FormClosing, so this runs when gShutdown is set or for other close
    ''' reasons. _size is saved as it stands, so Original may store 0 or the bar's Maximum.
    ''' </summary>
    Private Sub frmSendPictures_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmResizePictures_jpgCompression", CStr(tbCompr.Value))
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmResizePictures_Size", CStr(_size))
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmResizePictures_Rename", txtRename.Text)
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmResizePictures_Folder", txtFolder.Text)
    End Sub

    ''' <summary>
    ''' Builds a free name in the same folder by appending txtRename.Text and a counter that starts
    ''' at 1. Example: C:\a\IMG.jpg with Copy gives C:\a\IMGCopy1.jpg, or IMGCopy2.jpg when that
    ''' already exists.
    ''' </summary>
    Private Function GetRenamePath(ByVal Path As String) As String
        Dim sFilename As String, sExt As String, NewNamePath As String
        Dim iCopyCount As Integer
        sFilename = System.IO.Path.GetFileNameWithoutExtension(Path)
        sExt = System.IO.Path.GetExtension(Path)
        Do
            iCopyCount += 1
            NewNamePath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Path), sFilename & txtRename.Text & CStr(iCopyCount) & sExt)
        Loop While File.Exists(NewNamePath)
        Return NewNamePath
    End Function

    ''' <summary>
    ''' A user close is cancelled and the form is hidden, so the same instance and its control
    ''' values are reused by the next ResizeImages call. Only when gShutdown is set, or the close
    ''' has another reason, does the form really close.
    ''' </summary>
    Private Sub frmResizePictures_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ClsGlobal.gBLNEsc = False
        If e.CloseReason = CloseReason.UserClosing And ClsGlobal.gShutdown = False Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub
    ''' <summary>
    ''' Restores the last compression, size, rename suffix and target folder. Load runs on first
    ''' showing only. When that is the ShowDialog in ResizeImages, the bar range is already set from
    ''' the first item, and the restored size replaces the Original choice made there. Example: a
    ''' saved 1024 with Maximum 4000 puts the bar at 1024 with the 1024 preset checked.
    ''' </summary>
    Private Sub frmResizePictures_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tbCompr.Value = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmResizePictures_jpgCompression", CStr(clsGrafics.jpgCompression), ""))
        _size = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmResizePictures_Size", CStr(tbarPicSize.Maximum), ""))
        txtRename.Text = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmResizePictures_Rename", "Copy", "")
        txtFolder.Text = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmResizePictures_Folder", Path.Combine(My.Forms.frmMain.Listview.path, "Copy"), "")
        ' Clamping: a value at or above Maximum becomes Maximum, and one below Minimum, such as a
        ' saved 0 from Original, also becomes Maximum.
        If _size >= tbarPicSize.Maximum Then _size = tbarPicSize.Maximum
        If _size < tbarPicSize.Minimum Then _size = tbarPicSize.Maximum
        tbarPicSize.Value = _size
        ' The handler is called directly because assigning an unchanged Value raises no
        ' ValueChanged.
        tbarPicSize_ValueChanged(sender, e)
        ' New-name mode is always the starting option; the chosen option is not among the saved
        ' settings.
        optNewName.Checked = True
        Initlang("")
    End Sub

    ''' <summary>
    ''' The browser starts in a Copy folder under the main list's path until a folder has been
    ''' picked once. A pick goes to txtFolder, whose TextChanged handler switches to Folder mode
    ''' when the folder exists.
    ''' </summary>
    Private Sub btnSelFolder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSelFolder.Click
        If fbdlg.SelectedPath = "" Then
            fbdlg.SelectedPath = Path.Combine(My.Forms.frmMain.Listview.path, "Copy")
        End If
        If fbdlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtFolder.Text = fbdlg.SelectedPath
        End If
    End Sub

    Private Sub frmResizePictures_MaximizedBoundsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MaximizedBoundsChanged
    End Sub

    ''' <summary>
    ''' OK is enabled only when the selected option can work: Folder needs an existing folder, New
    ''' name needs a non-empty suffix, and Overwrite needs nothing.
    ''' </summary>
    Private Sub opt_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optFolder.CheckedChanged, optNewName.CheckedChanged, optOverwrite.CheckedChanged
        Dim rb As System.Windows.Forms.RadioButton
        rb = CType(sender, RadioButton)
        If rb.Checked Then
            If rb Is optFolder Then
                If ClsGlobal.DirectoryExists(txtFolder.Text) Then
                    btnOK.Enabled = True
                Else
                    btnOK.Enabled = False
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
    ''' Typing or picking an existing folder switches to Folder mode by itself, and that checked
    ''' change also runs opt_CheckedChanged. While Folder mode is active, a path that does not exist
    ''' disables OK.
    ''' </summary>
    Private Sub txtFolder_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFolder.TextChanged
        If optFolder.Checked Then
            If ClsGlobal.DirectoryExists(txtFolder.Text) Then
                btnOK.Enabled = True
            Else
                btnOK.Enabled = False
            End If
        Else
            If ClsGlobal.DirectoryExists(txtFolder.Text) Then
                optFolder.Checked = True
                btnOK.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' With an empty suffix GetRenamePath would append only the counter, turning IMG.jpg into
    ''' IMG1.jpg, so New name mode keeps OK disabled until a suffix is entered.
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
    ''' Escape only raises gBLNEsc; the resize loops notice it after their DoEvents calls and stop,
    ''' and ResizeImages clears it afterwards.
    ''' </summary>
    Private Sub frmResizePictures_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            ClsGlobal.gBLNEsc = True
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Only records OK; ResizeImages reads _dlgRes after ShowDialog returns, alongside the form's
    ''' own DialogResult.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ClsGlobal.gStatus = "frmResizePictures.btnOKCLick Start"
        _dlgRes = System.Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Records Cancel, which ResizeImages treats like any result other than OK.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ClsGlobal.gStatus = "frmResizePictures.btnCancelCLick Start"
        _dlgRes = System.Windows.Forms.DialogResult.Cancel
    End Sub
End Class
