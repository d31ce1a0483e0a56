' Implements the main form's menu and list-view handlers. The options handler copies shared
' settings into the settings dialog, shows it modally, and writes validated values back on OK,
' reloading the list view when the thumbnail size or view mode changes. Other handlers convert RAW
' files, edit picture properties, open the viewer, send pictures, rename, switch language and
' navigate folders. Most handlers branch on Listview.VirtualMode and then read
' ColSelected/ColChecked or the standard SelectedItems/CheckedItems. Option Compare Text makes the
' string = and <> comparisons below case-insensitive, but not IndexOf.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports LibBrabeTro.clsCol
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsGrafics
Imports prjFTP
Imports clsPPData
Imports LibBrabeTro.clsErrorHandling
Imports System.Windows.Forms.ListView
Imports LibBrabeTro
Imports System.Runtime.InteropServices
Imports PictureListView.ucPictureListview
Imports System.Deployment.Application

Partial Public Class frmMain
    Inherits Form

#Region "Main-Form"


    ''' <summary>
    ''' On OK, each RAW entry is validated on its own. A rejected entry shows a message and keeps
    ''' its old value, while the other entries are still applied.
    ''' </summary>
    Private Sub mnuOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim res As DialogResult

        With frmSettings2
            ' Assigning a NumericUpDown value outside Minimum..Maximum throws, so an out-of-range
            ' stored threshold leaves the dialog's previous value in place.
            If AutoCorrectThreshhold >= .nudAutoCorrectThreshhold.Minimum AndAlso AutoCorrectThreshhold <= .nudAutoCorrectThreshhold.Maximum Then
                .nudAutoCorrectThreshhold.Value = CDec(AutoCorrectThreshhold)
            End If
            ' There is no range guard here, so Listview.ThumbSize must already lie within
            ' nudThumbs' range.
            .nudThumbs.Value = Listview.ThumbSize
            .txtRAWProgram.Text = _RawProgram
            .txtRAWExt.Text = _RawExt
            .txtRAWCommand.Text = _RawCommand
            .txtRawFastCommand.Text = _RawFastCommand
            .txtRawConvert.Text = _RawConvertCommand
            ' The two radio buttons are driven by one flag, so exactly one of them starts checked.
            .rbtnFast.Checked = Listview.ThumbsFast
            .rbtnSlow.Checked = Not Listview.ThumbsFast
            '### 1.0.38 August 2013
            .chkShowPicturesScroll.Checked = _LoadPicsOnScroll
            '### 1.0.36 June 2013
            .chkSaveRawThumbs.Checked = _SaveRawThumbs

            .chkShowRaw.Checked = _ShowRaw

            '### 1.0.40 November 2013
            .SendToPath = SendToPathThunderBird
            ' The checkbox only reflects whether a send-to path is set. On OK only SendToPath is
            ' read back, not this checkbox.
            .chkSendTo.Checked = Not String.IsNullOrEmpty(SendToPathThunderBird)

            .chkSimpleMapi.Checked = _blnSimpleMapi


            ' This guard works the same way as the threshold guard, so an out-of-range stored
            ' compression keeps the dialog's value.
            If jpgCompression >= .nudCompression.Minimum AndAlso _
                jpgCompression <= .nudCompression.Maximum Then
                .nudCompression.Value = jpgCompression
            End If
            .chkPromptToSaveChanges.Checked = PromptToSaveChanges
            .chkUseEmbeddedColorProfile.Checked = UseEmbeddedColorProfile
            .chkFolderPreview.Checked = Listview.FolderPreview

            ' Uses the default frmSettings2 instance, so values left from an earlier opening are
            ' overwritten only where assigned above.
            res = .ShowDialog
        End With

        If res = DialogResult.OK Then

            ' setts is only an alias for the same default instance. Setting it to Nothing later
            ' clears the alias, not the form.
            Dim setts As frmSettings2 = frmSettings2

            ' Reloads when the thumbnail size changed or when the virtual menu's check state
            ' disagrees with the list view's current mode. The Integer/Decimal comparison is
            ' numeric, so 120 versus 120.0 counts as unchanged.
            If CInt(Listview.ThumbSize) <> setts.nudThumbs.Value OrElse _
               mnuVirtual.Checked <> Listview.VirtualMode Then
                ' Reload sources in order: a plain folder if there is neither a category nor FTP
                ' properties, then the parent category, otherwise the FTP directory. Overwrite
                ' makes existing thumbnails get rebuilt at the new size.
                Listview.ThumbSize = CInt(setts.nudThumbs.Value)
                'Load new pictures

                If Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing Then
                    LoadListView("")
                Else
                    If Listview.Category IsNot Nothing Then
                        'Neu laden des Categorys
                        Listview.LoadCategory(Listview.ParentCategory, False, clsPictureDataListview.OverWriteExuisting.Overwrite)
                    Else
                        'Reload FTP-Files
                        Listview.LoadFTPDir(Listview.FTPProps, Listview.ShowSubFolders, clsPictureDataListview.OverWriteExuisting.Overwrite)
                    End If

                End If
            End If

            ' Applied whether or not a reload happened above.
            Listview.ThumbsFast = setts.rbtnFast.Checked

            ' The RAW fields are validated and stored only while RAW display is checked. With it
            ' unchecked, edits to those fields are discarded and the old values remain.
            If setts.chkShowRaw.Checked Then

                Dim strCommand As String = setts.txtRAWCommand.Text

                ' Accepted when empty or when all three placeholders occur. IndexOf is
                ' case-sensitive here, so "x $RAWFiles $Thumb" (no $Size) or "$thumb" is rejected.
                If String.IsNullOrEmpty(strCommand) OrElse (strCommand.IndexOf("$RAWFiles") > -1 AndAlso strCommand.IndexOf("$Thumb") > -1 AndAlso _
                    strCommand.IndexOf("$Size") > -1) Then
                    _RawCommand = strCommand
                Else
                    MsgBox(GetLang("InvalidRawCommand", "Ungültiges RAW Command", Me))
                End If

                strCommand = setts.txtRawFastCommand.Text

                If String.IsNullOrEmpty(strCommand) OrElse (strCommand.IndexOf("$RAWFiles") > -1 AndAlso strCommand.IndexOf("$Thumb") > -1 AndAlso _
                    strCommand.IndexOf("$Size") > -1) Then
                    _RawFastCommand = strCommand
                Else
                    MsgBox(GetLang("InvalidRawFastCommand", "Ungültiges RAW Schnell Command", Me))
                End If

                ' The extension is lowercased before storing so it matches the lowercased
                ' Path.GetExtension results used elsewhere. ".cr2" passes, while "cr2" and "."
                ' fail the length/dot rule.
                Dim strExt As String = setts.txtRAWExt.Text.ToLower

                If String.IsNullOrEmpty(strExt) OrElse (strExt.Length > 1 AndAlso strExt.Substring(0, 1) = ".") Then
                    _RawExt = strExt
                Else
                    MsgBox(GetLang("InvalidRawExtension!", "Ungültige RAW Extension!", Me))
                End If

                strExt = setts.txtRAWProgram.Text

                ' A non-empty program path must name an existing file. Otherwise RAW display is
                ' switched off in the dialog, so the _ShowRaw assignment below stores False.
                If String.IsNullOrEmpty(strExt) OrElse File.Exists(strExt) Then
                    _RawProgram = strExt
                Else
                    MsgBox(GetLang("RawProgramNotFound", "RAW Programm wurde nicht gefunden!", Me))
                    setts.chkShowRaw.Checked = False
                End If

                strCommand = setts.txtRawConvert.Text

                ' The convert command needs only $RAWFiles and $Thumb; $Size is not required.
                If String.IsNullOrEmpty(strCommand) OrElse (strCommand.IndexOf("$RAWFiles") > -1 AndAlso strCommand.IndexOf("$Thumb") > -1) Then
                    _RawConvertCommand = strCommand
                Else
                    MsgBox(GetLang("InvalidRawCommand", "Ungültiges RAW-Convert Command", Me))
                End If

                _SaveRawThumbs = setts.chkSaveRawThumbs.Checked

            End If

            ' Assigned after the RAW block so that the forced switch-off for a missing program is
            ' included.
            _ShowRaw = setts.chkShowRaw.Checked


            'Store them
            UpdateRawSettings()

            ' UpdateRawSettings runs after _ShowRaw and the RAW fields are final, so it sees the
            ' values just accepted.
            PromptToSaveChanges = setts.chkPromptToSaveChanges.Checked
            _LoadPicsOnScroll = setts.chkShowPicturesScroll.Checked
            UseEmbeddedColorProfile = setts.chkUseEmbeddedColorProfile.Checked
            AutoCorrectThreshhold = CDbl(setts.nudAutoCorrectThreshhold.Value)
            _blnSimpleMapi = setts.chkSimpleMapi.Checked

            SendToPathThunderBird = setts.SendToPath
            Listview.FolderPreview = setts.chkFolderPreview.Checked

            ' The viewer may never have been opened, so its menu is synchronized only when it
            ' exists.
            If _frmViewer IsNot Nothing Then
                _frmViewer.mnuUseEmbeddedColorProfile.Checked = UseEmbeddedColorProfile
            End If

            setts = Nothing

            ' Pushes the flag assigned a few lines above into the list view.
            Listview.LoadPicsOnScroll = _LoadPicsOnScroll

            ' Reads the default instance again because the local alias was cleared. Decimal is
            ' converted to Integer for the viewer's compression.
            jpgCompression = CInt(frmSettings2.nudCompression.Value)
            If _frmViewer IsNot Nothing Then
                _frmViewer.UcpB.PicCompression = jpgCompression
            End If

        End If

    End Sub


    ''' <summary>
    ''' Converts selected items whose lowercased extension equals the stored RAW extension. The
    ''' progress bar counts every item, RAW or not.
    ''' </summary>
    Private Sub mnuConvertRaw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuConvertRaw.Click


        If Listview.VirtualMode Then
            gStatusProgressbar.Visible = True
            ' In virtual mode the selection comes from ColSelected, and items are still re-checked
            ' for Selected before conversion.
            gStatusProgressbar.Maximum = Listview.ColSelected.Count
            gStatusProgressbar.Value = 0

            For Each lvItem As ListViewItem In Listview.ColSelected

                If lvItem.Selected Then
                    If Path.GetExtension(lvItem.Name).ToLower = _RawExt Then
                        ConvertImageRaw(lvItem.Name)
                    End If
                End If

                ' Guarded so Value never exceeds Maximum, which would throw.
                If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then
                    gStatusProgressbar.Value += 1
                End If

            Next

        Else

            gStatusProgressbar.Visible = True
            gStatusProgressbar.Maximum = Listview.SelectedItems.Count
            gStatusProgressbar.Value = 0

            For Each lvItem As ListViewItem In Listview.SelectedItems

                If lvItem.Selected Then
                    If Path.GetExtension(lvItem.Name).ToLower = _RawExt Then
                        ConvertImageRaw(lvItem.Name)
                    End If
                End If

                If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then
                    gStatusProgressbar.Value += 1
                End If

            Next

        End If

        gStatusProgressbar.Visible = False

    End Sub

    ''' <summary>
    ''' Shows properties for the selected picture. If no image is cached in the item's LVItemProps,
    ''' the image is taken from the viewer or loaded from disk, and edited properties are saved
    ''' back.
    ''' </summary>
    Private Sub mnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProperties.Click

        'Zeige die Eigenschaften des ausgewählten Bildes an

        If Listview.SelLVItem IsNot Nothing Then

            ' DirectCast throws if the item's Tag is not an LVItemProps.
            Dim ItemProps As LVItemProps = DirectCast(Listview.SelLVItem.Tag, LVItemProps)

            If ItemProps.Img Is Nothing Then

                Dim blnWasLoaded As Boolean
                Dim img As System.Drawing.Image = Nothing
                Dim pStream As FileStream
                Dim strExt As String
                Dim pic As System.Drawing.Image

                Try

                    ' Reuses the viewer's image and stream when it shows the same file.
                    ' blnWasLoaded stays False, so the Finally block leaves those viewer-owned
                    ' objects alone.
                    If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = Listview.SelLVItem.Name Then
                        img = _frmViewer.UcpB.Image
                        pStream = _frmViewer.UcpB.Stream
                    Else

                        If File.Exists(Listview.SelLVItem.Name) Then
                            ' The stream is kept open because Image.FromStream needs it for the
                            ' image's lifetime, and it is later passed to SaveImgProperties.
                            pStream = New FileStream(Listview.SelLVItem.Name, FileMode.Open)
                            Try
                                img = System.Drawing.Image.FromStream(pStream)
                                blnWasLoaded = True
                            Catch ex As Exception
                                ' On a decode failure the stream is closed before rethrowing. The
                                ' outer Catch then shows the message.
                                pStream.Dispose()
                                Throw ex
                            Finally
                            End Try
                        Else
                            ' For a missing file, both img and pStream stay Nothing and the dialog
                            ' receives no image.
                            pStream = Nothing
                        End If

                    End If

                    ' Held True during the dialog and save, and reset in Finally so an error
                    ' cannot leave it set.
                    _blnDontUpdate = True
                    If My.Forms.frmImgProp.ShowPictureProperties(img, Listview.SelLVItem.Name) Then

                        'Save The Image in Meta Data
                        strExt = Path.GetExtension(Listview.SelLVItem.Name).ToLower

                        ' JPEG extensions have their properties written through SaveImgProperties
                        ' with the open stream. Other formats update only the list item's
                        ' properties and refresh its pictures.
                        Select Case strExt
                            Case ".jpg", ".jpeg", ".jpe"
                                LibBrabeTro.clsGrafics.SaveImgProperties(img, Listview.SelLVItem.Name, pStream, Listview.SelLVItem)

                            Case Else

                                ' Copying into a new Bitmap keeps the pixels valid after img and
                                ' its stream are disposed in Finally.
                                pic = New Bitmap(img)
                                LibBrabeTro.clsGrafics.SetLVItemProps(Listview.SelLVItem, pic, pic.Size, 0, Nothing, -1, False, False)
                                Listview.GetPicsForLVItem(Listview.SelLVItem, True)

                        End Select


                        'reload image
                        If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = Listview.SelLVItem.Name Then
                            ' Reloads the viewer so it shows the just-saved file.
                            _frmViewer.GetImage(Listview.SelLVItem.Name, Listview.SelLVItem, Nothing)
                        End If

                    End If


                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally

                    ' Disposes only what this method opened itself.
                    If blnWasLoaded Then
                        img.Dispose()
                        img = Nothing
                        If pStream IsNot Nothing Then pStream.Dispose()
                    End If
                    _blnDontUpdate = False
                End Try
            Else
                My.Forms.frmImgProp.ShowPictureProperties(ItemProps.Img, Listview.SelLVItem.Name)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The Static flag makes frmMain_Load run on the first activation only. For an instance method
    ''' the flag is kept per form instance.
    ''' </summary>
    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Static blnFirstActivation As Boolean = True

        If blnFirstActivation Then
            blnFirstActivation = False
            frmMain_Load(sender, e)
        End If
    End Sub

    Private Sub frmMain_GiveFeedback(ByVal sender As System.Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles Me.GiveFeedback

    End Sub


    ''' <summary>
    ''' Guards against Resize firing before the status controls exist. The label gets half the strip
    ''' width and the progress bar the rest, less 30 pixels when wider than 30. For example, a width
    ''' of 801 gives a label of 400 and a bar of 401 - 30 = 371.
    ''' </summary>
    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        If StatusStrip IsNot Nothing AndAlso TSSLbl IsNot Nothing AndAlso gStatusProgressbar IsNot Nothing Then
            TSSLbl.Width = StatusStrip.ClientSize.Width \ 2
            gStatusProgressbar.Child.Width = CInt(StatusStrip.ClientSize.Width - TSSLbl.Width)
            If gStatusProgressbar.Child.Width > 30 Then
                gStatusProgressbar.Child.Width -= 30
            End If
            gStatusProgressbar.Visible = True
            gStatusProgressbar.Child.AutoSize = False
        End If

    End Sub

    ''' <summary>
    ''' Works like a radio group: all submenus are unchecked, then the clicked one is checked. Its
    ''' Tag holds the count of pictures per print.
    ''' </summary>
    Private Sub mnuPicturesPerPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim Menu_Renamed As ToolStripMenuItem
        Menu_Renamed = DirectCast(sender, ToolStripMenuItem)

        UncheckmnuPicturePerPrint()

        Menu_Renamed.Checked = True

        Dim pictPerPrint As Integer = CInt(Menu_Renamed.Tag)

        ' A positive count marks the item (checked normally, selected in virtual mode) so it is
        ' included in printing. The count, including 0, is stored in the item's Number.
        If Listview.SelLVItem IsNot Nothing Then

            If pictPerPrint > 0 Then

                If Not Listview.VirtualMode Then
                    Listview.SelLVItem.Checked = True
                Else
                    Listview.SelLVItem.Selected = True
                End If

            End If

            Dim ItemProps As LVItemProps = DirectCast(Listview.SelLVItem.Tag, LVItemProps)
            ItemProps.Number = pictPerPrint

        End If

    End Sub

    Private Sub UncheckmnuPicturePerPrint()

        ' The loop variable is typed, so every drop-down entry must be a ToolStripMenuItem or the
        ' cast throws.
        For Each subMenu As ToolStripMenuItem In mnuPicturesPerPrint.DropDownItems
            subMenu.Checked = False
        Next

    End Sub

    Private Sub mnuSort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Listview.Sort(0, False)

    End Sub

    ''' <summary>
    ''' Cancels navigation while drawing or loading is in progress, which prevents a second load
    ''' from starting.
    ''' </summary>
    Private Sub Listview_SelectFolder(ByVal Sender As Object, ByVal e As PictureListView.ucPictureListview.SelectFolderEventArgs) Handles Listview.SelectFolder

        If clsGrafics.IsDrawing > 0 OrElse Listview.isLoading Then
            e.Cancel = True
            Exit Sub
        End If

        Dim strPath As String = e.Folder

        Try
            gStatus = "frmMain.Listview_SelectFolder loading path " & strPath

            If DirectoryExists(strPath) Then

                ' The current folder entry records its selected image before LoadListView replaces
                ' the items, so the selection can be restored when returning to it. The two flags
                ' let callers skip the history update or the reload.
                If Not _blnDontAddFolder Then
                    If Folders.Count > 0 Then
                        If Listview.SelLVItem IsNot Nothing Then
                            Folders(iFolder).selImagePath = Listview.SelLVItem.Name
                        End If
                    End If
                End If

                If Not _blnDontLoadLV Then
                    LoadListView(strPath)
                End If

                If Not _blnDontAddFolder Then
                    AddPathToFolders(strPath, Nothing)
                End If

            End If
        Catch ex As UnauthorizedAccessException
            MsgBox(ex.Message)
        Catch ex As Exception

            ' An access denial may arrive wrapped in another exception, in which case only its
            ' message is shown. Anything else goes to HandleError.
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType Is GetType(UnauthorizedAccessException) Then
                MsgBox(ex.InnerException.Message)
            Else
                HandleError(ex, "")
            End If
        End Try
    End Sub

    Private Sub mnuStartViewer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStartViewer.Click

        ' Creates the viewer lazily and hands the same instance to frmResizePictures and
        ' modGrafics so they all share one viewer.
        If _frmViewer Is Nothing OrElse _frmViewer.Disposing Then
            _frmViewer = New frmViewer
            _frmViewer.lFrmMain = Me
            frmResizePictures._frmViewer = _frmViewer
            modGrafics._frmViewer = _frmViewer
        End If


        If Listview.SelLVItem IsNot Nothing Then

            ' The built-in viewer does not open RAW files. Answering Yes starts the file through
            ' the shell, so its associated program opens it, and the cursor is restored on both
            ' the success and the error path.
            If Path.GetExtension(Listview.SelLVItem.Name).ToLower = _RawExt Then
                If MessageBox.Show(GetLang("OpenRawWithViewerNotPossible", "Öffnen von RAW-Dateien mit dem eingebauten Viewer nicht möglich!" & vbNewLine & _
                                    "Möchten sie stattdessen das registrierte Programm verwenden?", Me), "Open RAW not possible", _
                                        MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Try
                        Me.Cursor = Cursors.WaitCursor
                        Dim p As Process = System.Diagnostics.Process.Start(Listview.SelLVItem.Name)
                        Me.Cursor = Cursors.Default
                    Catch ex As Exception
                        Me.Cursor = Cursors.Default
                        MsgBox(ex.Message)
                    End Try

                End If
            Else

                ' Restores the fit-to-print state from stored settings, using the current check
                ' state as the default, and parses the text with CBool.
                _frmViewer.mnuFitToPrint.Checked = CBool(GetSetting("PhotoPrinter", "Settings", "FitToPrint", _
                 CStr(_frmViewer.mnuFitToPrint.Checked), ""))

                _frmViewer.Show()
                _frmViewer.BringToFront()
                ' The image is loaded by list index, not by path.
                _frmViewer.LoadImage(Listview.SelLVItemIndex)
            End If
        End If

    End Sub

    ''' <summary>
    ''' In virtual mode the checked items are CheckedItem wrappers, so their lvItem is unwrapped.
    ''' Nothing is sent when no item is checked.
    ''' </summary>
    Private Sub mnuSendChecked_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendChecked.Click

        Dim col As New clsCol.clsColLVItems()

        If Not Listview.VirtualMode Then

            For Each lvItem As ListViewItem In Listview.CheckedItems
                col.Add(lvItem)
            Next

        Else
            For Each lvItem As clsCol.CheckedItem In Listview.ColChecked
                col.Add(lvItem.lvItem)
            Next
        End If

        If col.Count > 0 Then
            My.Forms.frmSendPictures.SendImages(col, _blnSimpleMapi, SendToPathThunderBird)

        End If


    End Sub

    ''' <summary>
    ''' Unlike RAW conversion, ColSelected items are taken here without re-checking Selected.
    ''' </summary>
    Private Sub mnuSendSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendSelection.Click

        Dim col As New clsCol.clsColLVItems()

        If Not Listview.VirtualMode Then

            For Each lvItem As ListViewItem In Listview.SelectedItems
                col.Add(lvItem)
            Next

        Else
            For Each lvItem As ListViewItem In Listview.ColSelected
                col.Add(lvItem)
            Next
        End If

        If col.Count > 0 Then
            My.Forms.frmSendPictures.SendImages(col, _blnSimpleMapi, SendToPathThunderBird)

        End If

    End Sub

    Private Sub cmnuBHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuBHide.Click

        cmnuB.Hide()

    End Sub

    Private Sub mnuRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRename.Click

        ' _tvIsSelected decides whether the tree node or the list item enters label editing.
        If _tvIsSelected Then
            If clsTV.SelectedNode IsNot Nothing Then
                clsTV.SelectedNode.BeginEdit()
            End If
        Else
            If Listview.SelLVItem IsNot Nothing Then
                Listview.SelLVItem.BeginEdit()
            End If
        End If

    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' blnAboutClicked is True only while the modal dialog is open and is reset once ShowDialog
        ' returns.
        frmInfo.blnCallInitLang = True
        frmInfo.blnAboutClicked = True
        Call frmInfo.ShowDialog()
        frmInfo.blnAboutClicked = False

    End Sub

    Private Sub LanguageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Menu_Renamed As ToolStripMenuItem
        Menu_Renamed = DirectCast(sender, ToolStripMenuItem)

        ResetLangMenu()

        Menu_Renamed.Checked = True

        ' Uses the same uncheck-then-check pattern as the pictures-per-print menu. Initlang runs
        ' only when the Tag differs, and under Option Compare Text "DE" and "de" count as equal.
        If CStr(Menu_Renamed.Tag) <> Language Then
            Language = CStr(Menu_Renamed.Tag)
            Initlang("")
        End If

    End Sub

    Private Sub mnuImportLang_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Both language handlers create one frmImportLang on first use and share it afterwards.
        If _frmImportLang Is Nothing Then
            _frmImportLang = New frmImportLang(My.Application)
        End If

        _frmImportLang.ImportLang()

    End Sub

    Private Sub mnuEditLang_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If _frmImportLang Is Nothing Then
            _frmImportLang = New frmImportLang(My.Application)
        End If

        _frmImportLang.EditLang(LangSettings)

    End Sub

    Private Sub mnuSetMarginsToHardMargin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' When printing is disabled, the click does nothing.
        If blnPrintingEnabled Then
            SetMarginsToHardMargin()
        End If
    End Sub
#End Region

End Class
