' Menu, context-menu and list event handlers of the main form. They check selected picture items,
' open the viewer or an outside program, move settings between the form and the options dialog,
' convert raw files, and show and save picture properties. They also run the first load on
' activation, lay out the status strip and handle the pictures-per-print menu. The handlers share
' the form's raw settings fields, the _frmViewer instance and flags such as
' _blnDontCallEnableMenus, _blnDontUpdate and Listview.blnDontCallItemChecked, which mute other
' handlers while bulk work runs. Option Compare Text makes the "=" string comparisons here, such
' as "Default" and the raw extension, case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports LibBrabeTro
Imports PictureListView
Imports prjFTP
Imports clsPPData
Imports clsFolderTreeview

Imports clsZoomPictureBox
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    ''' <summary>
    ''' Last choice of the copy/move context menu, written only by the three cmnu handlers below:
    ''' Copy, Move or Cancel.
    ''' </summary>
    Private CopyMove As ClsGlobal.enumCopyMove

#End Region

    ''' <summary>
    ''' Runs only outside virtual mode. More than five selected items take a bulk path that mutes
    ''' per-item events, filters to picture files and fills ColChecked itself. Smaller selections
    ''' are checked one by one and left to the list's own ItemChecked handling.
    ''' </summary>
    Private Sub mnuCheckSelected_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCheckSelected.Click
        ClsGlobal.gStatus = "frmMain.mnuCheckSelected_Click Start"
        Dim lvItem As ListViewItem = Nothing
        If Listview.VirtualMode = False Then
            Try
                ' Keeps enableMenus from running during the loop; the flag is cleared in Finally
                ' and enableMenus is then called once.
                _blnDontCallEnableMenus = True
                'this is more effizient, but I don´t know, if this is the right counter for display!
                If Listview.SelectedItems.Count > 5 Then
                    Try
                        ' Stops each Checked change from running the list's per-item processing;
                        ' the work is done inline below and a single ItemChecked call follows in
                        ' Finally.
                        Listview.blnDontCallItemChecked = True
                        For Each lvItem In Listview.SelectedItems
                            ' Captured before the check below, so only items that were unchecked
                            ' on entry and are checked now are added to ColChecked.
                            Dim blnAlreadyChecked As Boolean = lvItem.Checked

                            ' An item is checked only if its ImageIndex is not 0 and it is a file,
                            ' or is not a folder and is not an existing directory. Its extension
                            ' must also be in the list, or be the raw extension when raw items may
                            ' be checked. A dot is appended before the lookup, so "a.JPG" gives
                            ' ".jpg." and is found, while ".jp" gives ".jp." and is not matched as
                            ' part of ".jpg".
                            If lvItem.ImageIndex <> 0 AndAlso _
                                ( _
                                ((CType(lvItem.Tag, LVItemProps)).isFile OrElse _
                                (Not (CType(lvItem.Tag, LVItemProps)).isFolder AndAlso Not ClsGlobal.DirectoryExists(lvItem.Name))) _
                                AndAlso ((System.IO.Path.GetExtension(lvItem.Name).Length > 0 AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(System.IO.Path.GetExtension(lvItem.Name).ToLower & ".") <> -1) OrElse (Listview.blnCheckRawItems AndAlso System.IO.Path.GetExtension(lvItem.Name).ToLower = Listview.RawExtension)) _
                                ) Then
                                lvItem.Checked = True
                            End If

                            If blnAlreadyChecked = False AndAlso lvItem.Checked Then
                                ClsGlobal.gStatus = "frmMain.mnuCheckSelected_Click AddItemToColChecked " & lvItem.Name
                                Dim newCheckItem As New clsCol.CheckedItem
                                newCheckItem.lvItem = lvItem
                                ' ColChecked is keyed by item name, so an item already there is
                                ' not added a second time.
                                If Not Listview.ColChecked.Contains(newCheckItem.lvItem.Name) Then
                                    ' Thumbnails are copied only for ImageIndex above 1. If the
                                    ' copy fails, the error is logged and the item is still added
                                    ' without images.
                                    If newCheckItem.lvItem.ImageIndex > 1 Then
                                        Try
                                            newCheckItem.smallImage = Listview.SmallImageList.Images(newCheckItem.lvItem.ImageIndex)
                                            newCheckItem.largeImage = Listview.LargeImageList.Images(newCheckItem.lvItem.ImageIndex)
                                        Catch ex As Exception
                                            ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "frmMain.mnuCheckSelected_Click", False))
                                        End Try
                                    End If
                                    newCheckItem.lvItemProps = CType(newCheckItem.lvItem.Tag, LVItemProps)
                                    newCheckItem.FileName = newCheckItem.lvItem.Name
                                    Listview.ColChecked.Add(newCheckItem)

                                    ' Items whose name contains the current list path are colored
                                    ' yellow, other items violet; when no path is set the color is
                                    ' left as is.
                                    If String.IsNullOrEmpty(Listview.path) = False Then
                                        If lvItem.Name.IndexOf(Listview.path) <> -1 Then
                                            lvItem.BackColor = Color.Yellow
                                        Else
                                            lvItem.BackColor = Color.Violet
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    Finally
                        Listview.blnDontCallItemChecked = False
                        ' After the loop, lvItem still holds the last item enumerated, or Nothing
                        ' if none was, and one ItemChecked call stands in for all the muted ones.
                        Listview_ItemChecked(Nothing, New ItemCheckedEventArgs(lvItem))
                    End Try
                Else
                    ' Setting Checked here fires the list's ItemChecked for each item, with no
                    ' extension filter.
                    For Each lvItem In Listview.SelectedItems
                        lvItem.Checked = True

                    Next
                End If

            Finally
                _blnDontCallEnableMenus = False
            End Try
            enableMenus()
        End If
    End Sub

    ''' <summary>
    ''' Three routes. With _OpenWithDefaultApp set, "Default" opens the default application, and any
    ''' other value must be an existing program, which is started with the selected item. Otherwise
    ''' a raw file is handed to the shell through Process.Start, and every other file opens in the
    ''' internal viewer. A Nothing _OpenWithDefaultApp compares equal to "" in VB and counts as
    ''' unset.
    ''' </summary>
    Private Sub Listview_StartViewer(ByVal Sender As Object, ByRef e As PictureListView.ucPictureListview.StartViewerEventArgs) Handles Listview.StartViewer
        ClsGlobal.gStatus = "frmMain.StartViewer Start"
        If Not _OpenWithDefaultApp = "" Then
            If _OpenWithDefaultApp = "Default" Then
                mnuDefaultApp_Click(Me, New System.EventArgs())
            Else
                If Not System.IO.File.Exists(_OpenWithDefaultApp) Then
                    MessageBox.Show(ClsGlobal.GetLang("AppNotFound", "Die Anwendung wurde nicht gefunden!", Me), "File Error!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ElseIf Not Listview.SelLVItem Is Nothing Then
                    Cursor = Cursors.WaitCursor
                    Try
                        ' The name is wrapped in quotes so a path with spaces reaches the program
                        ' as one argument.
                        Dim p As Process = Process.Start(_OpenWithDefaultApp, """" & Listview.SelLVItem.Name & """")

                        Cursor = Cursors.Default
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    Finally
                        Cursor = Cursors.Default
                    End Try
                End If
            End If
        ElseIf System.IO.Path.GetExtension(e.LVItem.Name).ToLower = _RawExt Then
            Try
                Cursor = Cursors.WaitCursor
                Dim p As Process = Process.Start(e.LVItem.Name)

                Cursor = Cursors.Default
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                Cursor = Cursors.Default
            End Try
        Else
            ' A new viewer is made when none exists or the old one is or has been disposed, and the
            ' shared references in frmResizePictures and modGrafics are repointed to it.
            If _frmViewer Is Nothing OrElse _frmViewer.IsDisposed OrElse _frmViewer.Disposing Then
                ' The new viewer gets a back-reference to this form before it is shown.
                _frmViewer = New frmViewer
                _frmViewer.lFrmMain = Me
                frmResizePictures._frmViewer = _frmViewer
                modGrafics._frmViewer = _frmViewer
            End If
            ' The picture box is undocked and only the inner control scrolls, so the image keeps
            ' its own size and scrolls inside the viewer.
            _frmViewer.UcpB.Pbox.Dock = DockStyle.None
            _frmViewer.AutoScroll = False
            _frmViewer.UcpB.AutoScroll = True
            ' FitToPrint is read from the stored settings, with the menu's current state as the
            ' default when nothing is stored.
            _frmViewer.mnuFitToPrint.Checked = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "FitToPrint", CStr(_frmViewer.mnuFitToPrint.Checked), ""))
            _frmViewer.Show()
            _frmViewer.BringToFront()
            ' TopMost is held only while the first image loads; DoEvents lets the shown form paint
            ' before LoadImage blocks, then TopMost is dropped so other windows can cover the
            ' viewer.
            _frmViewer.TopMost = True
            Application.DoEvents()
            _frmViewer.LoadImage(e.LVItem.Index)
            _frmViewer.TopMost = False
        End If
        ClsGlobal.gStatus = "frmMain.StartViewer Finished"
    End Sub

    Private Sub cmnuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuCopy.Click
        Me.CopyMove = ClsGlobal.enumCopyMove.Copy
    End Sub

    Private Sub cmnuMove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuMove.Click
        Me.CopyMove = ClsGlobal.enumCopyMove.Move
    End Sub

    Private Sub cmnuCopyMoveCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuCopyMoveCancel.Click
        Me.CopyMove = ClsGlobal.enumCopyMove.Cancel
    End Sub

    ''' <summary>
    ''' The warning is shown every time, before the dialog opens.
    ''' </summary>
    Private Sub mnuMultiTask_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMultiTask.Click
        MessageBox.Show(ClsGlobal.GetLang("MultiTaskingMayNotWork", "Achtung! Das Multitasking funktioniert nicht auf allen Rechnern!", "general"), "Multitasking", MessageBoxButtons.OK, MessageBoxIcon.Information)
        frmMultitask.ShowDialog()
    End Sub

    ''' <summary>
    ''' Copies the current settings into frmSettings2, shows it modally, and on OK writes the values
    ''' back and reloads the list when needed.
    ''' </summary>
    Private Sub mnuOptions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOptions.Click
        With frmSettings2
            ' A NumericUpDown throws ArgumentOutOfRangeException for a value outside
            ' Minimum..Maximum. An out-of-range threshold is therefore not assigned, and the
            ' control keeps its previous value.
            If clsGrafics.AutoCorrectThreshhold >= .nudAutoCorrectThreshhold.Minimum AndAlso clsGrafics.AutoCorrectThreshhold <= .nudAutoCorrectThreshhold.Maximum Then _
                .nudAutoCorrectThreshhold.Value = CType(clsGrafics.AutoCorrectThreshhold, Decimal)
            .nudThumbs.Value = Listview.ThumbSize
            .txtRAWProgram.Text = _RawProgram
            .txtRAWExt.Text = _RawExt
            .txtRAWCommand.Text = _RawCommand
            .txtRawFastCommand.Text = _RawFastCommand
            .txtRawConvert.Text = _RawConvertCommand
            .rbtnFast.Checked = Listview.ThumbsFast
            .rbtnSlow.Checked = Not Listview.ThumbsFast
            .chkShowPicturesScroll.Checked = _LoadPicsOnScroll
            .chkSaveRawThumbs.Checked = _SaveRawThumbs
            .chkShowRaw.Checked = _ShowRaw
            .SendToPath = ClsGlobal.SendToPathThunderBird
            .chkSendTo.Checked = Not String.IsNullOrEmpty(ClsGlobal.SendToPathThunderBird)
            .chkSimpleMapi.Checked = _blnSimpleMapi
            If clsGrafics.jpgCompression >= .nudCompression.Minimum AndAlso clsGrafics.jpgCompression <= .nudCompression.Maximum Then _
                .nudCompression.Value = clsGrafics.jpgCompression
            .chkPromptToSaveChanges.Checked = ClsGlobal.PromptToSaveChanges
            .chkUseEmbeddedColorProfile.Checked = clsGrafics.UseEmbeddedColorProfile
            .chkFolderPreview.Checked = Listview.FolderPreview

            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                With frmSettings2
                    ' Changing thumb size or virtual mode reloads from the list's source: no
                    ' category and no FTP data reloads the folder, a category reloads the
                    ' category, and anything else reloads the FTP directory. CSByte of the virtual
                    ' menu's state passes -1 for True and 0 for False.
                    If CType(Listview.ThumbSize, Decimal) <> .nudThumbs.Value OrElse Me.mnuVirtual.Checked <> Listview.VirtualMode Then
                        Listview.ThumbSize = CInt(.nudThumbs.Value)
                        If Listview.Category Is Nothing AndAlso CType(Listview, clsPictureFTPListview).FTPProps Is Nothing Then
                            LoadListView("")
                        ElseIf Not Listview.Category Is Nothing Then
                            Listview.LoadCategory(Listview.ParentCategory, False, CSByte(Me.mnuVirtual.Checked))
                        Else
                            Listview.LoadFTPDir(CType(Listview, clsPictureFTPListview).FTPProps, Listview.ShowSubFolders, CSByte(Me.mnuVirtual.Checked))
                        End If

                    End If

                    Listview.ThumbsFast = .rbtnFast.Checked

                    ' Raw fields are read and checked only while raw display is ticked; otherwise
                    ' the previous raw values stay. Each field is checked on its own, so one bad
                    ' entry shows a message and keeps its old value while the other fields are
                    ' still applied.
                    If .chkShowRaw.Checked Then
                        Dim tempstr As String = .txtRAWCommand.Text
                        ' A raw command must be empty or contain all three placeholders $RAWFiles,
                        ' $Thumb and $Size.
                        If String.IsNullOrEmpty(tempstr) OrElse (tempstr.IndexOf("$RAWFiles") > -1 AndAlso tempstr.IndexOf("$Thumb") > -1 AndAlso tempstr.IndexOf("$Size") > -1) Then
                            _RawCommand = tempstr
                        Else
                            MsgBox(ClsGlobal.GetLang("InvalidRawCommand", "Ungültiges RAW Command", Me))
                        End If

                        tempstr = .txtRawFastCommand.Text
                        If String.IsNullOrEmpty(tempstr) OrElse (tempstr.IndexOf("$RAWFiles") > -1 AndAlso tempstr.IndexOf("$Thumb") > -1 AndAlso tempstr.IndexOf("$Size") > -1) Then
                            _RawFastCommand = tempstr
                        Else
                            MsgBox(ClsGlobal.GetLang("InvalidRawFastCommand", "Ungültiges RAW Schnell Command", Me))
                        End If

                        tempstr = .txtRAWExt.Text.ToLower
                        ' The extension is lowercased and must be empty or start with a dot and be
                        ' longer than one character. ".cr2" is accepted, while "cr2" and "." are
                        ' rejected.
                        If String.IsNullOrEmpty(tempstr) OrElse (tempstr.Length > 1 AndAlso tempstr.Substring(0, 1) = ".") Then
                            _RawExt = tempstr
                        Else
                            MsgBox(ClsGlobal.GetLang("InvalidRawExtension!", "Ungültige RAW Extension!", Me))
                        End If

                        tempstr = .txtRAWProgram.Text
                        If String.IsNullOrEmpty(tempstr) OrElse System.IO.File.Exists(tempstr) Then
                            _RawProgram = tempstr
                        Else
                            MsgBox(ClsGlobal.GetLang("RawProgramNotFound", "RAW Programm wurde nicht gefunden!", Me))
                            ' A program that does not exist also unticks raw display, so _ShowRaw
                            ' below becomes False.
                            .chkShowRaw.Checked = False
                        End If

                        tempstr = .txtRawConvert.Text
                        ' The convert command needs only $RAWFiles and $Thumb; $Size is not
                        ' required.
                        If String.IsNullOrEmpty(tempstr) OrElse (tempstr.IndexOf("$RAWFiles") > -1 AndAlso tempstr.IndexOf("$Thumb") > -1) Then
                            _RawConvertCommand = tempstr
                        Else
                            MsgBox(ClsGlobal.GetLang("InvalidRawCommand", "Ungültiges RAW-Convert Command", Me))
                        End If

                        _SaveRawThumbs = .chkSaveRawThumbs.Checked
                    End If
                    _ShowRaw = .chkShowRaw.Checked

                    ' Runs after the raw fields and _ShowRaw are assigned, so it sees the values
                    ' just accepted.
                    UpdateRawSettings()

                    ClsGlobal.PromptToSaveChanges = .chkPromptToSaveChanges.Checked

                    _LoadPicsOnScroll = .chkShowPicturesScroll.Checked
                    clsGrafics.UseEmbeddedColorProfile = .chkUseEmbeddedColorProfile.Checked
                    clsGrafics.AutoCorrectThreshhold = CDbl(.nudAutoCorrectThreshhold.Value)
                    _blnSimpleMapi = .chkSimpleMapi.Checked
                    ClsGlobal.SendToPathThunderBird = .SendToPath
                    Listview.FolderPreview = .chkFolderPreview.Checked
                    ' An open viewer's menu is kept in step with the new color profile setting.
                    If Not _frmViewer Is Nothing Then _frmViewer.mnuUseEmbeddedColorProfile.Checked = clsGrafics.UseEmbeddedColorProfile
                End With
                ' These lines sit outside the inner With but still read frmSettings2, after the
                ' dialog closed with OK.
                Listview.LoadPicsOnScroll = _LoadPicsOnScroll
                clsGrafics.jpgCompression = CInt(frmSettings2.nudCompression.Value)
                If Not _frmViewer Is Nothing Then _frmViewer.UcpB.PicCompression = clsGrafics.jpgCompression
            End If
        End With

    End Sub

    ''' <summary>
    ''' Converts each selected item with the raw extension. Virtual mode reads ColSelected,
    ''' otherwise SelectedItems. The progress bar maximum is the selection count and moves once per
    ''' item, capped at the maximum, so 3 selected items with 1 raw file convert one file and the
    ''' bar runs 0 to 3.
    ''' </summary>
    Private Sub mnuConvertRaw_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuConvertRaw.Click
        If Listview.VirtualMode Then
            ClsGlobal.gStatusProgressbar.Visible = True
            ClsGlobal.gStatusProgressbar.Maximum = Listview.ColSelected.Count
            ClsGlobal.gStatusProgressbar.Value = 0
            For Each lviNu As ListViewItem In Listview.ColSelected
                If lviNu.Selected AndAlso System.IO.Path.GetExtension(lviNu.Name).ToLower = _RawExt Then
                    ConvertImageRaw(lviNu.Name)
                End If
                If ClsGlobal.gStatusProgressbar.Value < ClsGlobal.gStatusProgressbar.Maximum Then
                    ClsGlobal.gStatusProgressbar.Value += 1
                End If
            Next
        Else
            ClsGlobal.gStatusProgressbar.Visible = True
            ClsGlobal.gStatusProgressbar.Maximum = Listview.SelectedItems.Count
            ClsGlobal.gStatusProgressbar.Value = 0
            For Each lviNu As ListViewItem In Listview.SelectedItems
                If lviNu.Selected AndAlso System.IO.Path.GetExtension(lviNu.Name).ToLower = _RawExt Then
                    ConvertImageRaw(lviNu.Name)
                End If
                If ClsGlobal.gStatusProgressbar.Value < ClsGlobal.gStatusProgressbar.Maximum Then
                    ClsGlobal.gStatusProgressbar.Value += 1
                End If
            Next
        End If

        ClsGlobal.gStatusProgressbar.Visible = False
    End Sub

    ''' <summary>
    ''' When the item's props already hold an image, that image is shown and nothing is saved.
    ''' Otherwise an image is taken from the viewer if it shows the same path, or decoded from the
    ''' file. After OK in the properties dialog it is saved and the views are refreshed.
    ''' </summary>
    Private Sub mnuProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuProperties.Click
        If Listview.SelLVItem Is Nothing = False Then
            Dim intOpenedHere As Integer = 0, props As LVItemProps = CType(Listview.SelLVItem.Tag, LVItemProps)
            If props.Img Is Nothing Then
                Dim newimage As System.Drawing.Image = Nothing
                Dim fstream As FileStream = Nothing
                Try
                    ' The viewer's image and stream are reused when it shows this file;
                    ' intOpenedHere stays 0, so they are not disposed here.
                    If _frmViewer.PicPath = Listview.SelLVItem.Name Then
                        newimage = _frmViewer.UcpB.Image
                        fstream = _frmViewer.UcpB.Stream
                    ElseIf System.IO.File.Exists(Listview.SelLVItem.Name) Then
                        ' The stream stays open because an Image made by Image.FromStream needs
                        ' its stream for its whole lifetime; it is also passed to
                        ' SaveImgProperties for JPEG files.
                        fstream = New FileStream(Listview.SelLVItem.Name, FileMode.Open)
                        Try
                            newimage = System.Drawing.Image.FromStream(fstream)
                            intOpenedHere = 1

                        Catch ex As Exception
                            ' A file that cannot be decoded has its stream closed before the
                            ' exception goes on to the outer Catch, which shows the message.
                            fstream.Close()
                            Throw ex
                        Finally
                        End Try
                    Else
                        fstream = Nothing
                    End If
                    ' Under Mono a picture read from a stream has no EXIF properties: they are read from the file.
                    If newimage IsNot Nothing AndAlso newimage.PropertyIdList.Length = 0 AndAlso File.Exists(Listview.SelLVItem.Name) Then newimage = Image.FromFile(Listview.SelLVItem.Name)
                    ' _blnDontUpdate stays True while the dialog is open and the save runs, and is
                    ' cleared in Finally on every path.
                    _blnDontUpdate = True
                    If frmImgProp.ShowPictureProperties(newimage, Listview.SelLVItem.Name) Then
                        Select Case System.IO.Path.GetExtension(Listview.SelLVItem.Name).ToLower
                            ' JPEG files are saved through SaveImgProperties, using the open
                            ' stream.
                            Case ".jpg", ".jpeg", ".jpe"
                                clsGrafics.SaveImgProperties(newimage, Listview.SelLVItem.Name, fstream, Listview.SelLVItem)

                            Case Else
                                ' Other formats are copied into a new Bitmap, stored in the item's
                                ' props, and the item's thumbnails are rebuilt.
                                Dim bmp As New Bitmap(newimage)
                                clsGrafics.SetLVItemProps(Listview.SelLVItem, CType(bmp, System.Drawing.Image), bmp.Size, 0, Nothing, -1, False, False)
                                Listview.GetPicsForLVItem(Listview.SelLVItem, True)

                        End Select

                        ' A viewer showing this file reloads it so the saved properties appear.
                        If _frmViewer.PicPath = Listview.SelLVItem.Name Then _frmViewer.GetImage(Listview.SelLVItem.Name, Listview.SelLVItem, Nothing)

                    End If

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    ' Only an image and stream opened in this method are released; those owned by
                    ' the viewer are left alone.
                    If intOpenedHere = 1 Then
                        newimage.Dispose()
                        newimage = Nothing
                        ' SaveImgProperties closes the stream of a saved JPEG and sets it to Nothing.
                        If fstream IsNot Nothing Then fstream.Close()
                    End If
                    _blnDontUpdate = False
                End Try

            Else
                frmImgProp.ShowPictureProperties(props.Img, Listview.SelLVItem.Name)
            End If
        End If
    End Sub

    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated, Me.Shown
        ' Static keeps the flag across activations, so the load runs only on the first activation
        ' (or on Shown, where no window manager activates the window), and initialization ends
        ' only after it.
        Static blnFirstLoad As Boolean = True
        If blnFirstLoad Then
            blnFirstLoad = False
            frmMain_Load(sender, e)
            _blnInitializing = False
        End If
    End Sub


    Private Sub frmMain_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles Me.GiveFeedback

    End Sub

    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Runs only once the status strip, label and progress bar exist. The label gets half the
        ' strip and the bar the rest, less 30 when that is over 30. A client width of 800 gives a
        ' label of 400 and a bar of 370; a width of 50 gives 25 and 25.
        If Not StatusStrip Is Nothing AndAlso Not TSSLbl Is Nothing AndAlso Not ClsGlobal.gStatusProgressbar Is Nothing Then
            TSSLbl.Width = StatusStrip.ClientSize.Width \ 2
            ClsGlobal.gStatusProgressbar.Child.Width = StatusStrip.ClientSize.Width - TSSLbl.Width
            If ClsGlobal.gStatusProgressbar.Child.Width > 30 Then ClsGlobal.gStatusProgressbar.Child.Width -= 30
            ClsGlobal.gStatusProgressbar.Visible = True
            ClsGlobal.gStatusProgressbar.Child.AutoSize = False
        End If
    End Sub

    ''' <summary>
    ''' Acts like a radio group: every entry is unchecked, then the clicked one is checked. Its Tag
    ''' holds the count. A count above 0 checks the selected item, or selects it in virtual mode,
    ''' and the count, 0 included, is written to the item's LVItemProps.
    ''' </summary>
    Private Sub mnuPicturesPerPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mnuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        UncheckmnuPicturePerPrint()
        mnuItem.Checked = True
        Dim number As Integer = CInt(mnuItem.Tag)
        If Not Listview.SelLVItem Is Nothing Then

            If number > 0 Then
                If Not Listview.VirtualMode Then
                    Listview.SelLVItem.Checked = True
                Else
                    Listview.SelLVItem.Selected = True
                End If
            End If
            Dim props As LVItemProps = CType(Listview.SelLVItem.Tag, LVItemProps)
            props.Number = number
        End If
    End Sub

    ''' <summary>
    ''' Every drop-down entry must be a ToolStripMenuItem, since the typed loop variable casts each
    ''' entry it visits.
    ''' </summary>
    Private Sub UncheckmnuPicturePerPrint()
        For Each mnu As ToolStripMenuItem In mnuPicturesPerPrint.DropDownItems
            mnu.Checked = False
        Next
    End Sub

    Private Sub mnuSort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSort.Click
        Listview.Sort(0, False)
    End Sub

End Class
