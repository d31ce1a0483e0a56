' A modal dialog where the user picks a target picture size and a JPEG compression, then sends the
' pictures behind a set of list view items by mail or to a path. SendImages sizes the track bar
' from the first item's picture and shows the dialog, which restores the saved settings on load.
' After OK, it collects one file per item, writing resized or in-memory pictures to temporary
' files. It passes that list to MAPI, simple MAPI or SendToThunderBird, then deletes the temporary
' files. The radio buttons and the size track bar keep the shared _size in step, with 0 meaning
' original size.
Imports System.Drawing
Imports System.Windows.Forms
Imports LibBrabeTro
Imports PictureListView

''' <summary>
'''   Klasse zum versenden von Bilder
''' </summary> 
Public Class frmSendPictures
    Inherits Form
    Implements IFrmLang

    Private Const className As String = "frmSendPictures"

    ''' <summary>
    ''' Target size in pixels passed to clsGrafics.SizeImage; 0 stands for the original size and
    ''' turns resizing off in SendImages.
    ''' </summary>
    Private _size As Int32

#Region "Language"

    Public Sub Initlang(Optional Language As String = "") Implements IFrmLang.Initlang
        If Language <> "" Then
            ClsGlobal.Language(True) = Language
        End If
        ClsGlobal.InitLang(Me)
        ' "Deutsch" gives BrabeTro.chm; any other language, for example English, gives
        ' BrabeTro.English.chm.
        Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language(True) = "Deutsch", ".", "." & ClsGlobal.Language(True) & ".") & "chm"
    End Sub

    Private Sub Me_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested
    End Sub

#End Region 'Language

    ''' <summary>
    ''' Preset buttons take their size from their own caption, so rb800 with the text "800" gives
    ''' 800. Setting tbarPicSize.Value here also runs tbarPicSize_ValueChanged, which may overwrite
    ''' _size again. With a Maximum of 700, choosing 800 clamps the bar to 700, and that handler
    ''' then checks rbOriginal and sets _size to 0.
    ''' </summary>
    Private Sub rb_CheckedChanged(sender As Object, e As EventArgs) Handles _
        rb1024.CheckedChanged, rb640.CheckedChanged, rb800.CheckedChanged, rbCustom.CheckedChanged, _
        rbOriginal.CheckedChanged

        Dim rb As RadioButton = CType(sender, RadioButton)
        If rb.Checked Then
            If rb.Name <> rbOriginal.Name AndAlso rb.Name <> rbCustom.Name Then
                _size = CInt(rb.Text)
                tbarPicSize.Value = If(_size <= tbarPicSize.Maximum, _size, tbarPicSize.Maximum)
            ElseIf rb.Name = rbOriginal.Name Then
                tbarPicSize.Value = tbarPicSize.Maximum
                _size = 0
            ElseIf rb.Name = rbCustom.Name Then
                ' Custom keeps whatever the track bar currently shows.
                _size = tbarPicSize.Value
            End If
        End If
    End Sub

#Region "SendImages"

    ''' <summary>
    '''   Bilder versenden
    ''' </summary>
    Public Sub SendImages(ByVal LVItems As clsCol.clsColLVItems, Optional ByVal blnSimpleMapi As Boolean = False, Optional ByVal SendToPath As String = "")
        ClsGlobal.gStatus = "frmSendPictures.SendImages Start"

        Dim isTmp As Boolean
        Dim tmpfiles As New System.Collections.Specialized.StringCollection

        Try
            If LVItems Is Nothing OrElse LVItems.Count < 1 Then Exit Sub
            ' Only the first item's picture decides the track bar range, and that range applies to
            ' every item sent.
            Dim lvwProp As LibBrabeTro.LVItemProps = CType(LVItems(0).Tag, LVItemProps)

            If lvwProp.Img Is Nothing Then
                ' The dot-delimited list is searched for the extension plus a trailing dot, so
                ' ".png" matches as ".png." while a partial such as ".jp" does not.
                If IO.File.Exists(LVItems(0).Name) AndAlso
                    IO.Path.GetExtension(LVItems(0).Name).Length > 0 AndAlso
                    ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(LVItems(0).Name).ToLower & ".") <> -1 Then
                    ' FileShare.ReadWrite lets the file be opened even while another stream has it
                    ' open for writing.
                    Using fs As IO.FileStream = New IO.FileStream(LVItems(0).Name,
                                                          IO.FileMode.Open,
                                                          IO.FileAccess.Read,
                                                          IO.FileShare.ReadWrite)

                        Using img As Image = Image.FromStream(fs)
                            tbarPicSize.Maximum = If(img.Width > img.Height, img.Width, img.Height)
                        End Using
                        fs.Close()
                    End Using
                Else
                    ' Fallback range when the first item has neither an in-memory image nor a
                    ' readable picture file.
                    tbarPicSize.Maximum = 2000
                End If

            Else
                tbarPicSize.Maximum = If(lvwProp.Img.Width > lvwProp.Img.Height, lvwProp.Img.Width, lvwProp.Img.Height)
            End If

            tbarPicSize.Minimum = 1
            ' Setting Value to Minimum first means the next step moves the bar to Maximum and so
            ' raises ValueChanged.
            tbarPicSize.Value = tbarPicSize.Minimum

            Me.rbOriginal.Checked = True

            Me.btnSend.Text = ClsGlobal.GetLang("Send", "Senden", Me) & " " &
                      CStr(LVItems.Count) & " " & ClsGlobal.GetLang("Pictures", "Bilder", Me)

            ' Load runs inside ShowDialog, after the Maximum above is set, so the restored size is
            ' clamped to this picture.
            Dim res As DialogResult = Me.ShowDialog()

            ' Exit Try still runs the Finally block; no temporary files exist yet, so nothing is
            ' deleted.
            If res <> DialogResult.OK Then Exit Try ' Send Cancel

            ' One slot per item; a slot stays Nothing when its item is skipped below, and the
            ' array is passed on as it is.
            Dim arrPicture(LVItems.Count - 1) As String

            ClsGlobal.gStatusProgressbar.Minimum = 0
            ClsGlobal.gStatusProgressbar.Maximum = LVItems.Count - 1
            ClsGlobal.gStatusProgressbar.Visible = True
            Dim sCount As Int32

            Dim tmpfile As String
            Dim fn As String
            For sCount = 0 To LVItems.Count - 1
                ClsGlobal.gStatusProgressbar.Value = sCount

                lvwProp = CType(LVItems(sCount).Tag, LVItemProps)
                If lvwProp.Img Is Nothing AndAlso IO.File.Exists(LVItems(sCount).Name) Then 'Bilder auf der Festplatte
                    ' Files on disk are passed by their own path unless a size is chosen, and only
                    ' then is a temporary copy made.
                    If _size > 0 AndAlso Not rbOriginal.Checked Then
                        If ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(LVItems(sCount).Name).ToLower & ".") <> -1 Then
                            ' If the viewer is showing this same file, its open stream is closed
                            ' before Image.FromFile opens the file again.
                            If modGrafics._frmViewer.PicPath = LVItems(sCount).Name AndAlso modGrafics._frmViewer.UcpB.Stream IsNot Nothing Then
                                modGrafics._frmViewer.UcpB.Stream.Close()
                                modGrafics._frmViewer.UcpB.Stream = Nothing
                            End If
                            Using imgOrgin As Image = Image.FromFile(LVItems(sCount).Name)
                                Using imgResized As Image = clsGrafics.SizeImage(_size, imgOrgin)
                                    tmpfile = ClsGlobal.getTmpFile(LVItems(sCount).Name, "", "", False)
                                    ' A name without an extension or ending in ".tmp" is turned
                                    ' into a picture name, for example "x.tmp" into "x.jpg".
                                    If Not IO.Path.HasExtension(tmpfile) OrElse IO.Path.GetExtension(tmpfile) = ".tmp" Then
                                        tmpfile = IO.Path.ChangeExtension(tmpfile, ".jpg")
                                    End If
                                    isTmp = True
                                    ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("CreatingTmpFile", "Erstelle temporäre Datei für ", Me) & LVItems(sCount).Name)
                                    clsGrafics.SaveImg(imgResized, tmpfile, tbCompr.Value)

                                    tmpfiles.Add(tmpfile)
                                    arrPicture(sCount) = tmpfile
                                    ' Continue For leaves both Using blocks, so the original and
                                    ' resized images are disposed before the next item.
                                    Continue For
                                End Using
                            End Using

                        ElseIf IO.Path.GetExtension(LVItems(sCount).Name).ToLower = clsGrafics.RawExtension Then
                            ' Raw files are converted to a JPEG at the chosen size; the returned
                            ' file is treated as temporary and deleted afterwards.
                            fn = clsGrafics.GetJPGFromRaw(LVItems(sCount).Name, _size, "")
                            arrPicture(sCount) = fn
                            tmpfiles.Add(fn) : isTmp = True
                        End If
                    Else
                        arrPicture(sCount) = LVItems(sCount).Name
                    End If
                Else  'Images
                    ' Items without a readable file are sent from memory: first the image stored
                    ' in the item's properties, otherwise the thumbnail in the list view's large
                    ' image list.
                    Dim imgOrg As Image = Nothing
                    If lvwProp.Img IsNot Nothing Then
                        imgOrg = lvwProp.Img
                    ElseIf LVItems(sCount).ImageIndex > 1 Then
                        imgOrg = CType(LVItems(sCount).ListView, ucPictureListview).ListViewLargeImageList.Images(LVItems(sCount).ImageIndex)
                    End If

                    If imgOrg Is Nothing Then Continue For ' Fehler beim Laden ?

                    Dim img2 As Image
                    Dim isResized As Boolean

                    If _size > 0 AndAlso Not rbOriginal.Checked Then
                        img2 = clsGrafics.SizeImage(_size, imgOrg)
                        isResized = True
                    Else
                        img2 = imgOrg
                    End If

                    tmpfile = ClsGlobal.getTmpFile(LVItems(sCount).Name, "", "", False)
                    If Not IO.Path.HasExtension(tmpfile) OrElse IO.Path.GetExtension(tmpfile) = ".tmp" Then
                        tmpfile = IO.Path.ChangeExtension(tmpfile, ".jpg")
                    End If
                    isTmp = True
                    ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("CreatingTmpFile", "Erstelle temporäre Datei für ", Me) & LVItems(sCount).Name)
                    ' Even an unresized in-memory image is written to a temporary file, because
                    ' the senders take file paths.
                    clsGrafics.SaveImg(img2, tmpfile, tbCompr.Value)

                    arrPicture(sCount) = tmpfile
                    tmpfiles.Add(tmpfile)
                    ' Only the resized copy is disposed; the original belongs to the item's
                    ' properties or the image list.
                    If isResized AndAlso img2 IsNot Nothing Then
                        img2.Dispose()
                        img2 = Nothing
                    End If
                End If

            Next

            ClsGlobal.gStatus = "frmSendPictures.SendImagesCall clsMapi.SendMail Pictures: " & CStr(arrPicture.Length)

            ' An empty SendToPath selects mail, and any other value goes to SendToThunderBird with
            ' that path.
            If String.IsNullOrEmpty(SendToPath) Then
                Dim iRet As Int32

                If blnSimpleMapi Then
                    iRet = clsSimpleMapi.SendMail(arrPicture, CStr(arrPicture.Length) & " " & ClsGlobal.GetLang("Pictures", "Bilder", Me), Nothing, Nothing, "")

                Else
                    iRet = clsMapi.SendMail(arrPicture, CStr(arrPicture.Length) & " " & ClsGlobal.GetLang("Pictures", "Bilder", Me), "", "", "")
                End If

                ' A nonzero return is read as a MapiErrors value. A user abort is ignored, and any
                ' other value is shown by its enum name.
                If iRet <> 0 Then   ' In Mapi-Konstante umwandeln
                    Dim mapiErr As clsMapi.MapiErrors = CType(iRet, clsMapi.MapiErrors)
                    If mapiErr <> clsMapi.MapiErrors.MAPI_USER_ABORT Then
                        MsgBox(ClsGlobal.GetLang("ErrorSendMail", "Fehler beim Senden ", Me) & System.Enum.GetName(mapiErr.GetType(), mapiErr))
                    End If
                End If
            Else
                ClsGlobal.SendToThunderBird(arrPicture, SendToPath, Me)
            End If
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "frmSendPictures.SendImages")

        Finally
            ' The temporary files are deleted as soon as the send call returns or an error is
            ' handled.
            If isTmp Then
                For Each tmpfile As String In tmpfiles
                    IO.File.Delete(tmpfile)
                Next
            End If

            ClsGlobal.gStatusProgressbar.Visible = False
        End Try

        Cursor = Cursors.Default

    End Sub

#End Region 'Send

#Region "UseComponents"

    Private Sub tbarPicSize_ValueChanged(sender As Object, e As EventArgs) Handles tbarPicSize.ValueChanged
        _size = tbarPicSize.Value

        ' The preset cases are tested before Maximum, so a Maximum of exactly 800 checks rb800 and
        ' keeps 800 rather than switching to original.
        Select Case _size
            Case 640
                rb640.Checked = True

            Case 800
                rb800.Checked = True

            Case 1024
                rb1024.Checked = True

            Case tbarPicSize.Maximum
                rbOriginal.Checked = True
                ' Reaching the right end of the bar means original size, stored as 0.
                _size = 0

            Case Else
                rbCustom.Checked = True
                rbCustom.Text = ClsGlobal.GetLang("Custom", "Custom", "general") & CStr(_size)
        End Select
    End Sub

    Private Sub tbCompr_ValueChanged(sender As Object, e As EventArgs) Handles tbCompr.ValueChanged
        ' The two controls mirror each other; assigning an equal value raises no further
        ' ValueChanged, so the pair does not loop.
        nudCompression.Value = tbCompr.Value
    End Sub

    Private Sub nudCompression_ValueChanged(sender As Object, e As EventArgs) Handles nudCompression.ValueChanged
        tbCompr.Value = CInt(nudCompression.Value)
    End Sub

    Private Sub frmSendPictures_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmSendPictures_jpgCompression", CStr(tbCompr.Value))
        ' Saves 0 when original size was selected.
        ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmSendPictures_Size", CStr(_size))
    End Sub

    Private Sub frmSendPictures_Load(sender As Object, e As EventArgs) Handles Me.Load
        tbCompr.Value = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmSendPictures_jpgCompression", CStr(clsGrafics.jpgCompression), ""))
        ' The saved size is clamped to the current picture. 5000 with a Maximum of 3000 gives
        ' 3000, and a saved 0 is below the Minimum of 1, so it also becomes Maximum, meaning
        ' original.
        _size = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmSendPictures_Size", CStr(tbarPicSize.Maximum), ""))
        If _size >= tbarPicSize.Maximum Then _size = tbarPicSize.Maximum
        If _size < tbarPicSize.Minimum Then _size = tbarPicSize.Maximum

        tbarPicSize.Value = _size
        ' Called directly because assigning a Value equal to the current one raises no
        ' ValueChanged, yet the radio buttons and _size must still follow.
        tbarPicSize_ValueChanged(sender, e)
        'Sprache laden
        Initlang("")

    End Sub

#End Region 'UseComponents
End Class
