' Shows a dialog that lists an image's Exif properties, one label and text box per property, and
' writes confirmed edits back into that image. ShowPictureProperties reads the properties through
' clsExif and builds extra rows below the designer's first label and box pair. It then shows the
' form modally, disposes it, and returns whether any property was saved. Each editable box raises
' txtProp1_Validated, which finds its property through the box's Tag, converts the text by Exif
' type and stores it in _img while the dialog is open.
Option Explicit On 

Imports LibBrabeTro.ClsGlobal
Imports System.Windows.Forms
Imports LibBrabeTro
Imports System.Drawing.Imaging

Public Class frmImgProp
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' Parallel arrays where index N-1 holds row N; each added row copies its position and size
    ''' from the entry before it.
    ''' </summary>
    Dim lbls As Label()
    Dim tboxes As TextBox()
    ''' <summary>
    ''' Set only while the dialog is showing, so the Validated handler can write to the caller's
    ''' image object.
    ''' </summary>
    Dim _img As Image
    Dim _FileName As String
    Dim _Changed As Boolean
#Region "Multilanguage"
    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.initlang
        ' Keeps its value between calls on this form, so later calls without a language skip the
        ' reload.
        Static NewInit As Boolean
        If Language <> "" Then
            ClsGlobal.Language(True) = Language
            NewInit = False
        End If
        If NewInit = False Then
            ClsGlobal.InitLang(Me, 0, "")
            ' "Deutsch" gives "BrabeTro.chm"; "English" gives "BrabeTroEnglish.chm".
            Me.Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language(True) = "Deutsch", ".", ClsGlobal.Language(True) & ".") & "chm"
            NewInit = True
        End If

    End Sub
#End Region
    Friend Function ShowPictureProperties(ByRef img As Image, ByVal FileName As String) As Boolean
        ' One more than the number of rows filled so far.
        Dim N As Integer = 1
        Dim Exif As New clsExif
        ReDim lbls(N - 1)
        ReDim tboxes(N - 1)

        Initlang()


        Me.Text = System.IO.Path.GetFileName(FileName)
        _Changed = False

        lbls(N - 1) = Me.lblProp1
        tboxes(N - 1) = Me.txtProp1
        Exif.Read(img)
        ' With no properties the form is never shown, and the function closes, disposes and
        ' returns False.
        If Not Exif.ExifProperties Is Nothing Then
            _img = img
            _FileName = FileName
            ' The size row is appended last; ID -1 marks rows that are read-only and get no
            ' Validated handler.
            Exif.ExifProperties.Add(New clsExif.ExifProperty("Size", img.Size.ToString, -1, clsExif.ExifDataType.Undefined))
            For Each prop As clsExif.ExifProperty In Exif.ExifProperties
                ' The first property reuses the designer controls, whose box is already wired
                ' through Handles.
                If N = 1 Then
                    Me.lblProp1.Text = prop.Name
                    Me.txtProp1.Text = prop.Value
                    If prop.ID = -1 Then Me.txtProp1.ReadOnly = True
                    Me.txtProp1.Tag = prop
                    N = N + 1
                Else
                    ReDim Preserve lbls(N - 1)
                    ReDim Preserve tboxes(N - 1)
                    lbls(N - 1) = New Label
                    tboxes(N - 1) = New TextBox
                    tboxes(N - 1).Anchor = txtProp1.Anchor

                    tboxes(N - 1).Tag = prop
                    If prop.ID = -1 Then
                        tboxes(N - 1).ReadOnly = True
                    Else
                        AddHandler tboxes(N - 1).Validated, AddressOf txtProp1_Validated
                    End If
                    With tboxes(N - 1)
                        .Text = prop.Value
                        ' Each row sits 20 pixels below the last, so if txtProp1.Top is 40 the
                        ' third box lands at 80.
                        .Top = tboxes(N - 2).Top + 20
                        .Left = tboxes(N - 2).Left
                        .Width = tboxes(N - 2).Width
                        .Height = tboxes(N - 2).Height
                    End With
                    Me.Controls.Add(tboxes(N - 1))

                    With lbls(N - 1)
                        .Text = prop.Name
                        .Top = lbls(N - 2).Top + 20
                        .Left = lbls(N - 2).Left
                        .Width = lbls(N - 2).Width
                        .Height = lbls(N - 2).Height
                    End With
                    Me.Controls.Add(lbls(N - 1))
                    N = N + 1
                End If
            Next prop
            ' lbls(N - 2) is the last row because N was already incremented past it; the form's
            ' border (Height - ClientSize.Height) is added back so the button fits in the client
            ' area.
            Me.Height = lbls(N - 2).Top + 30 + Me.btnClose.Height + 10 + Me.Height - Me.ClientSize.Height

            Me.ShowDialog()
            _img = Nothing
        End If
        Me.Close()
        Me.Dispose()
        Return _Changed
    End Function

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    Private Function ConvertByteArrToString(ByVal pb As Byte()) As String
        ' Decodes all but the final byte, which drops a trailing terminator.
        Return System.Text.Encoding.UTF8.GetString(pb, 0, pb.Length - 1).Trim
    End Function

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()

    End Sub

    Private Sub txtProp1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProp1.Validated
        Dim txt As TextBox = DirectCast(sender, TextBox)
        Dim prop As clsExif.ExifProperty = DirectCast(txt.Tag, clsExif.ExifProperty)
        ' Only a box edited since it was filled or last left asks, once per edit; any answer but Yes
        ' leaves the image and _Changed untouched.
        If Not txt.Modified Then Exit Sub
        txt.Modified = False
        If MsgBox(String.Format(GetLang("SaveProperty", "Möchten Sie die Eigenschaft {0} speichern?", Me), prop.Name), MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
        Dim value As Byte()
        Dim type As clsExif.ExifDataType
        Dim propItem As PropertyItem
        ' An existing item keeps its stored type; a new one takes the property's type, with
        ' Undefined written as ASCIIstring.
        If clsExif.ContainsProperties(_img) AndAlso Array.IndexOf(_img.PropertyIdList, prop.ID) <> -1 Then
            'Item already exists, so edit it.
            propItem = _img.GetPropertyItem(prop.ID)
            type = propItem.Type
        Else
            'Item Does not exist, create new item
            propItem = Nothing
            type = If(prop.Type <> clsExif.ExifDataType.Undefined, prop.Type, clsExif.ExifDataType.ASCIIstring)
        End If
        Select Case type
            Case clsExif.ExifDataType.ASCIIstring
                value = clsExif.GetBytes(txt.Text)
            Case clsExif.ExifDataType.SignedByte
                ' One byte, the size of an Exif SBYTE.
                value = New Byte() {CByte(CInt(Val(txt.Text)) And &HFF)}
            Case clsExif.ExifDataType.Undefined
                ' Reached only for an existing item stored as Undefined; the text gets a trailing
                ' Chr(0) and is rewritten as an ASCII string.
                value = System.Text.Encoding.UTF8.GetBytes(txt.Text & Chr(0))
                type = clsExif.ExifDataType.ASCIIstring
            Case Else
                ' Other types leave the image and _Changed unchanged.
                MsgBox("PropertyItem Type " & CInt(type) & " not implementet!", MsgBoxStyle.Exclamation)
                Exit Sub
        End Select
        clsExif.SetProperty(_img, prop.ID, value, type)
        _Changed = True

    End Sub

    Private Sub frmImgProp_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

    End Sub
End Class
