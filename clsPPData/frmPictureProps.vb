' A modal dialog that edits one picture record and the picture's position within a category. Edit
' copies the row into the controls and stores 0 for a missing size, height or width. It then shows
' the form and writes back only when the result is OK. On OK it can also write the comment and
' description into the image file as EXIF tags, moves the picture to the chosen position and saves
' the pictures table. The OK and Cancel handlers set the result that Edit checks. Before each
' stage, Edit records the stage's name in gStatus.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro

Public Class frmPictureProps
    Implements LibBrabeTro.IFrmLang
    Private PicsRow As dsPP.PicturesRow

    Private Const ClassName As String = "frmPictureProps"
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initlang()
    End Sub

    ''' <summary>
    ''' Changes PictureRow in place. CatOPicsRow gives the current position and the category whose
    ''' position range limits nudPosition.
    ''' </summary>
    Public Sub Edit(ByRef PictureRow As dsPP.PicturesRow, _
                     ByRef CatOPicsRow As dsPP.CategoriesOfPicturesRow)
        gStatus = "frmPictureProps.Edit Start"
        Visible = False
        With PictureRow
            txtComment.Text = .Comment
            txtDescription.Text = .Description
            txtFile.Text = .File
            If Not .IsSizeNull Then
                ' Sizes up to 1024² bytes are shown in KB, larger ones in MB. For example, 2048
                ' bytes gives "2.0000KB" and 3,145,728 bytes gives "3.0000MB". The backslashes
                ' make K, B and M literal characters.
                txtFileLen.Text = If(.Size <= 1024 ^ 2, (.Size / 1024).ToString("#,###.0000\K\B"), (.Size / 1024 ^ 2).ToString("#,###.0000\M\B"))
            Else
                ' The 0 is written into the row even if the dialog is later cancelled. The text
                ' box keeps whatever text it already had.
                .Size = 0
            End If
            If Not .IsHeightNull Then
                TxtHeight.Text = .Height.ToString
            Else
                .Height = 0
            End If
            If Not .IsWidthNull Then
                txtWidth.Text = .Width.ToString
            Else
                .Width = 0
            End If
            txtName.Text = .Name
            dtCreated.Value = .DateCreated
            dtLastChange.Value = .DateLastChange
            ' The value is set while the designer range 0 to Long.MaxValue still applies, so
            ' any stored position fits. Raising Minimum to 1 afterwards lifts a null
            ' position from 0 to 1.
            nudPosition.Value = If(CatOPicsRow.IsPositionNull, 0, CatOPicsRow.Position)
            nudPosition.Minimum = 1
            ' The upper bound is one below what getNextPositionOfCat returns for the category, so
            ' a return of 6 allows positions 1 to 5. Lowering Maximum below the current Value also
            ' pulls Value down to the new bound.
            nudPosition.Maximum = CType(CatOPicsRow.Table.DataSet, dsPP).getNextPositionOfCat(CatOPicsRow.CategoryID, Nothing) - 1
            PicsRow = PictureRow
            gStatus = "frmPictureProps.Edit Hide"
            ' ShowDialog throws on a form that is already visible. The form is not shown before
            ' it: under Mono a form shown, hidden and then shown modally stays disabled.
            Me.Hide()
            gStatus = "frmPictureProps.Edit ShowDialog"
            ' Nothing is copied back into the row unless the user confirmed with OK.
            If ShowDialog() = Windows.Forms.DialogResult.OK Then
                gStatus = "frmPictureProps.Edit SetValues"
                .Comment = txtComment.Text
                .DateCreated = dtCreated.Value
                .DateLastChange = dtLastChange.Value
                .Description = txtDescription.Text
                .File = txtFile.Text
                .Name = txtName.Text
                ' The size is read again from disk, and EXIF tags are written, only when the path
                ' points to an existing file.
                If File.Exists(.File) Then
                    .Size = FileLen(.File)
                    If chkUpdateExif.Checked Then
                        gStatus = "frmPictureProps.Edit Loading Image"
                        ' The stream is opened for reading and writing and stays open, because
                        ' Image.FromStream needs its stream for the image's lifetime and
                        ' SaveImgProperties gets the same stream.
                        Using strm As New FileStream(.File, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                            Using Img As Image = Image.FromStream(strm)
                                gStatus = "frmPictureProps.Edit SetExifProperties"
                                ' An empty text box sets no tag.
                                If Not String.IsNullOrEmpty(txtComment.Text) Then
                                    clsExif.SetProperty(Img, clsExif.ExifTag.UserComment, clsExif.GetBytes(txtComment.Text), clsExif.ExifDataType.AsciiString)
                                End If
                                If Not String.IsNullOrEmpty(txtDescription.Text) Then
                                    clsExif.SetProperty(Img, clsExif.ExifTag.ImageDescription, clsExif.GetBytes(txtDescription.Text), clsExif.ExifDataType.AsciiString)
                                End If
                                gStatus = "frmPictureProps.Edit SaveImgProperties"
                                SaveImgProperties(Img, .File, strm, Nothing)
                            End Using
                        End Using
                    End If
                End If
                ' Repositioning and saving are in separate Try blocks, so a failed position change
                ' still lets the row be saved. Position errors go to HandleError, while a failed
                ' save shows the inner exception's message when there is one.
                Try
                    gStatus = "frmPictureProps.Edit SetPosition"
                    CType(CatOPicsRow.Table.DataSet, dsPP).SetPosition(CatOPicsRow, Convert.ToInt64(nudPosition.Value), Nothing)
                Catch ex As Exception
                    HandleError(ex, "frmPictureProps.Edit")
                End Try
                Try
                    CType(PictureRow.Table.DataSet, dsPP).UpdateDTPictures(PictureRow, Nothing, True)
                Catch ex As Exception
                    MsgBox(If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message))
                End Try
            End If
        End With
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' A language passed in is stored as the current language before this form's texts are
    ''' translated.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        If Language <> "" Then ClsGlobal.Language(True) = Language
        ClsGlobal.InitLang(Me, 0, "")
    End Sub

    Private Sub btnSelFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSelProgr.Click
        Using _Dialog As New Windows.Forms.OpenFileDialog
            With _Dialog
                ' Replace turns ".jpg.jpe" into ";*.jpg;*.jpe", and Substring(1) drops the leading
                ' semicolon. The same pattern list is used for both the label and the filter, with
                ' the raw extension added when ShowRaw is set.
                .Filter = GetLang("Pictures", "Bilder", Me) & _
                          "(" & ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm".Replace(".", ";*.").Substring(1) & If(ShowRaw, ";*" & clsGrafics.RawExtension, "") & ")|" & _
                          ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm".Replace(".", ";*.").Substring(1) & If(ShowRaw, ";*" & clsGrafics.RawExtension, "")
                .FileName = txtFile.Text
                ' The dialog opens in the folder of the file currently entered.
                .InitialDirectory = Path.GetDirectoryName(.FileName)
                .DefaultExt = ".jpg"
                .CheckFileExists = True
                .CheckPathExists = True
                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    txtFile.Text = .FileName
                End If
            End With
        End Using
    End Sub
End Class
