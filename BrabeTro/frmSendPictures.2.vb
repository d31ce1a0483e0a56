' Lets the user choose a target pixel size and JPEG compression for list-view pictures, then hands
' one file path per item to MAPI, Simple MAPI or a send-to path. SendImages sets the size
' trackbar's range from the first item, shows the form modally and, after OK, writes resized
' temporary copies, recording each one in a StringCollection so Finally can delete them. The radio
' buttons and the trackbar keep each other in step through their change handlers; both write
' _size, where 0 means the original size. Load restores the compression and size from saved
' settings, and FormClosed stores them again.
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal

Public Class frmSendPictures
    Implements LibBrabeTro.IFrmLang
    Private Const className As String = "frmSendPictures"
    ''' <summary>
    ''' Target size passed to clsGrafics.SizeImage and GetJPGFromRaw; 0 means send the original
    ''' size. Written by both change handlers, read by SendImages and saved on close.
    ''' </summary>
    Private _size As Integer
    ''' <summary>
    ''' Initialisiert die Komponenten mit der in ClsGlobal.Language hinterlegten Sprache.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        ' An empty argument keeps the language already set in ClsGlobal.
        If Language <> "" Then
            ClsGlobal.Language = Language
        End If
        ClsGlobal.InitLang(Me, 0, "")
        ' "Deutsch" gives "BrabeTro.chm"; another language, e.g. "English", gives
        ' "BrabeTroEnglish.chm".
        Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language = "Deutsch", ".", ClsGlobal.Language & ".") & "chm"
    End Sub

    Private Sub Me_HelpRequested(ByVal sender As System.Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
    End Sub

    Private Sub rb_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb1024.CheckedChanged, rb800.CheckedChanged, rb640.CheckedChanged, rbOriginal.CheckedChanged, rbCustom.CheckedChanged
        Dim rb As RadioButton = CType(sender, RadioButton)
        If rb.Checked Then
            ' Preset buttons carry their pixel size as their text, so rb800 gives _size 800; a
            ' non-numeric text would make CInt throw.
            If rb.Name <> rbOriginal.Name AndAlso rb.Name <> rbCustom.Name Then
                _size = CInt(rb.Text)
                ' Clamp to the first image's long side: with a 700-pixel maximum, choosing 800
                ' sets Value 700, and tbarPicSize_ValueChanged then switches to rbOriginal with
                ' _size 0.
                If _size <= tbarPicSize.Maximum Then
                    tbarPicSize.Value = _size
                Else
                    tbarPicSize.Value = tbarPicSize.Maximum
                End If
            ElseIf rb.Name = rbOriginal.Name Then
                tbarPicSize.Value = tbarPicSize.Maximum
                ' Needed even after the line above, because if Value is already at Maximum no
                ' ValueChanged fires to reset _size.
                _size = 0
            ElseIf rb.Name = rbCustom.Name Then
                ' Custom keeps whatever size the trackbar currently shows.
                _size = tbarPicSize.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sendet die Bilder in LVItem per eMail
    ''' </summary>
    ''' <param name="LVItems">Liste der Items</param>
    ''' <param name="blnSimpleMapi">Via SimpleMapi
    ''' <para>True = senden via SimpleMapi; False = senden via MAPI</para></param>
    Public Sub SendImages(ByVal LVItems As LibBrabeTro.clsCol.clsColLVItems, Optional ByVal blnSimpleMapi As Boolean = False, Optional ByVal SendToPath As String = "")
        Const cnstFunction As String = "frmSendPictures.SendImages"
        gStatus = cnstFunction & " Start"
        Dim WriteToTemp As Boolean
        Dim t As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
        Try
            Dim lviProp As LibBrabeTro.LVItemProps
            ' Nothing or an empty list leaves before the dialog opens; Finally still runs and
            ' hides the progress bar.
            If LVItems Is Nothing OrElse LVItems.Count < 1 Then Exit Sub
            ' Only the first item decides the trackbar range; later items may be larger or
            ' smaller.
            lviProp = CType(LVItems.Item(0).Tag, LibBrabeTro.LVItemProps)
            If lviProp.Img Is Nothing Then
                If IO.File.Exists(LVItems(0).Name) Then
                    'check allowed extensions
                    If IO.Path.GetExtension(LVItems(0).Name).Length > 0 AndAlso _
                                ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(LVItems(0).Name).ToLower & ".") <> -1 Then
                        ' Only the dimensions are needed: a 3000x2000 picture makes 3000 the
                        ' maximum. The extension test appends a dot so that ".PNG" matches ".png."
                        ' while a partial extension such as ".jp" does not.
                        Using fs As New IO.FileStream(LVItems(0).Name, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                            Using img As Image = Drawing.Image.FromStream(fs)
                                tbarPicSize.Maximum = If(img.Width > img.Height, img.Width, img.Height)
                            End Using
                            fs.Close()
                        End Using
                    Else
                        ' Unsupported extension or missing file: fall back to a 2000-pixel range.
                        tbarPicSize.Maximum = 2000
                    End If
                Else
                    tbarPicSize.Maximum = 2000
                End If
            Else
                tbarPicSize.Maximum = If(lviProp.Img.Width > lviProp.Img.Height, lviProp.Img.Width, lviProp.Img.Height)
            End If
            tbarPicSize.Minimum = 1
            ' Checking rbOriginal below moves Value to Maximum through rb_CheckedChanged and sets
            ' _size to 0. Load runs when the dialog is first shown, so a saved size can then
            ' replace this default.
            tbarPicSize.Value = tbarPicSize.Minimum

            rbOriginal.Checked = True

            ' For example "Send 3 Pictures" in English.
            btnSend.Text = GetLang("Send", "Senden", Me) & " " & LVItems.Count & " " & GetLang("Pictures", "Bilder", Me)
            If ShowDialog() = Windows.Forms.DialogResult.OK Then
                'Temporäre Bilder erstellen und versenden
                Dim pics(LVItems.Count - 1) As String
                ' The maximum equals the last loop index, so Value stays in range for every item.
                gStatusProgressbar.Minimum = 0
                gStatusProgressbar.Maximum = LVItems.Count - 1
                gStatusProgressbar.Visible = True
                Dim strFile As String = ""
                For index As Integer = 0 To LVItems.Count - 1
                    gStatusProgressbar.Value = index
                    lviProp = CType(LVItems(index).Tag, LibBrabeTro.LVItemProps)
                    If lviProp.Img Is Nothing AndAlso IO.File.Exists(LVItems(index).Name) Then
                        ' Without a resize, or with Original chosen, the file path is sent
                        ' unchanged.
                        If _size > 0 AndAlso Not rbOriginal.Checked Then
                            If ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(LVItems(index).Name).ToLower & ".") <> -1 Then
                                ' Closes the viewer's open stream on this same file before it is
                                ' loaded here.
                                If _frmViewer.PicPath = LVItems(index).Name AndAlso _frmViewer.UcpB.Stream IsNot Nothing Then
                                    _frmViewer.UcpB.Stream.Close()
                                    _frmViewer.UcpB.Stream = Nothing
                                End If
                                Using img As Image = Drawing.Image.FromFile(LVItems(index).Name)
                                    Using imgResult As Image = clsGrafics.SizeImage(_size, img)
                                        strFile = getTmpFile(LVItems(index).Name, "", "", False)
                                        ' A temp name with no extension or ending in ".tmp" is
                                        ' saved as JPEG, so "x.tmp" becomes "x.jpg".
                                        If IO.Path.HasExtension(strFile) = False OrElse
                                              IO.Path.GetExtension(strFile) = ".tmp" Then
                                            strFile = IO.Path.ChangeExtension(strFile, ".jpg")
                                        End If
                                        ' Tells Finally that t holds files to delete.
                                        WriteToTemp = True
                                        SetStatusLabel(GetLang("CreatingTmpFile", "Erstelle temporäre Datei für ", Me) & LVItems(index).Name)
                                        clsGrafics.SaveImg(imgResult, strFile, tbCompr.Value)
                                        t.Add(strFile)
                                        pics(index) = strFile
                                    End Using
                                End Using
                            ElseIf IO.Path.GetExtension(LVItems(index).Name).ToLower = clsGrafics.RawExtension Then
                                ' Raw files become a JPEG at _size; this path is not added to t.
                                ' An extension matching neither test leaves pics(index) Nothing.
                                pics(index) = clsGrafics.GetJPGFromRaw(LVItems(index).Name, _size, "")
                            End If
                        Else
                            pics(index) = LVItems(index).Name
                        End If
                    Else
                        'Kopie arbeiten, um die ursprünglichen Bilder nicht zu beeinträchtigen
                        Dim imgOrig As Image = Nothing
                        ' Prefer the in-memory image; otherwise use the list view's large
                        ' thumbnail, but only for ImageIndex above 1.
                        If lviProp.Img IsNot Nothing Then
                            imgOrig = lviProp.Img
                        ElseIf LVItems(index).ImageIndex > 1 Then
                            imgOrig = DirectCast(LVItems(index).ListView, PictureListView.ucPictureListview).ListViewLargeImageList.Images(LVItems(index).ImageIndex)
                        End If
                        If imgOrig IsNot Nothing Then
                            Dim imgToSave As Image
                            Dim blnNewImage As Boolean
                            ' blnNewImage is set only when SizeImage made a new image, so the
                            ' item's own Img or thumbnail is never disposed here.
                            If _size > 0 AndAlso Not rbOriginal.Checked Then
                                imgToSave = clsGrafics.SizeImage(_size, imgOrig)
                                blnNewImage = True
                            Else
                                imgToSave = imgOrig
                            End If
                            Dim strTmp As String = getTmpFile(LVItems(index).Name, "", "", False)
                            If IO.Path.HasExtension(strTmp) = False OrElse
                                              IO.Path.GetExtension(strTmp) = ".tmp" Then
                                strTmp = IO.Path.ChangeExtension(strTmp, ".jpg")
                            End If
                            WriteToTemp = True
                            SetStatusLabel(GetLang("CreatingTmpFile", "Erstelle temporäre Datei für ", Me) & LVItems(index).Name)
                            'Bild in JPG schreiben
                            clsGrafics.SaveImg(imgToSave, strTmp, tbCompr.Value)
                            pics(index) = strTmp
                            'Bild der Liste hinzufügen
                            t.Add(strTmp)
                            If blnNewImage AndAlso imgToSave IsNot Nothing Then
                                imgToSave.Dispose()
                                imgToSave = Nothing
                            End If
                        End If
                    End If
                Next index
                ' The subject below counts pics.Length, including any slot left Nothing.
                gStatus = cnstFunction & "Call clsMapi.SendMail Pictures: " & pics.Length
                'Per Simple MAPI versenden
                If String.IsNullOrEmpty(SendToPath) Then
                    Dim intMapiRes As Integer
                    If blnSimpleMapi Then
                        intMapiRes = clsSimpleMapi.SendMail(pics, pics.Length & " " & GetLang("Pictures", "Bilder", Me), Nothing, Nothing, "")
                    Else
                        intMapiRes = clsMapi.SendMail(pics, pics.Length & " " & GetLang("Pictures", "Bilder", Me), "", "", "")
                    End If
                    ' A nonzero result is read as MapiErrors. CANCEL is ignored silently; any
                    ' other code shows its enum name.
                    If intMapiRes <> 0 Then
                        Dim e_Mapi As LibBrabeTro.clsMapi.MapiErrors = CType(intMapiRes, clsMapi.MapiErrors)
                        If e_Mapi <> LibBrabeTro.clsMapi.MapiErrors.CANCEL Then
                            MsgBox(GetLang("ErrorSendMail", "Fehler beim Senden ", Me) & [Enum].GetName(e_Mapi.GetType(), e_Mapi))
                        End If
                    End If
                Else
                    ' A non-empty SendToPath bypasses MAPI. The temp files are deleted in Finally
                    ' as soon as this call returns.
                    SendToThunderBird(pics, SendToPath, Me)
                End If
            End If
        Catch ex As Exception
            ' Errors are only reported; Finally still deletes the temp files and hides the
            ' progress bar.
            clsErrorHandling.HandleError(ex, cnstFunction)
        Finally
            'TempBilder löschen
            If WriteToTemp Then
                For Each s As String In t
                    IO.File.Delete(s)
                Next
            End If
            'Progressbar ausblenden
            gStatusProgressbar.Visible = False
        End Try
        Cursor = Cursors.Default
    End Sub

    Private Sub tbarPicSize_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbarPicSize.ValueChanged
        _size = tbarPicSize.Value
        ' The presets are tested before Maximum, so an image whose long side is exactly 800
        ' selects rb800 rather than Original. Checking a button re-enters rb_CheckedChanged, which
        ' sets the same Value again, so no further event fires.
        Select Case _size
            Case 640
                rb640.Checked = True
            Case 800
                rb800.Checked = True
            Case 1024
                rb1024.Checked = True
            Case tbarPicSize.Maximum
                rbOriginal.Checked = True
                _size = 0
            Case Else
                rbCustom.Checked = True
                ' The custom label shows the number, for example the localized "Custom" followed
                ' by 1200.
                rbCustom.Text = GetLang("Custom", "Custom", "general") & _size
        End Select
    End Sub

    Private Sub tbCompr_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbCompr.ValueChanged
        ' The two compression controls mirror each other. The loop stops because assigning an
        ' equal value raises no ValueChanged.
        nudCompression.Value = tbCompr.Value
    End Sub

    Private Sub nudCompression_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudCompression.ValueChanged
        tbCompr.Value = Convert.ToInt32(nudCompression.Value)
    End Sub


    Private Sub frmSendPictures_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) _
                                        Handles Me.FormClosed
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmSendPictures_jpgCompression", CStr(tbCompr.Value))
        ' Saves 0 when Original is selected, which Load maps back to Maximum.
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmSendPictures_Size", CStr(_size))
    End Sub

    Private Sub frmSendPictures_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' With no stored value, the default is clsGrafics.jpgCompression.
        tbCompr.Value = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", _
                                                  "frmSendPictures_jpgCompression", CStr(clsGrafics.jpgCompression), ""))
        _size = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", _
                                                  "frmSendPictures_Size", CStr(tbarPicSize.Maximum), ""))

        ' Clamp the restored size: a saved 1024 with an 800 maximum becomes 800, and a saved 0
        ' (Original) is below Minimum and also becomes Maximum.
        If _size >= tbarPicSize.Maximum Then _size = tbarPicSize.Maximum
        If _size < tbarPicSize.Minimum Then _size = tbarPicSize.Maximum
        tbarPicSize.Value = _size
        ' Called directly because setting an unchanged Value raises no event, yet the radio
        ' buttons and the Maximum-to-0 mapping must still be applied.
        tbarPicSize_ValueChanged(sender, e)
        Me.Initlang("")
    End Sub
End Class
