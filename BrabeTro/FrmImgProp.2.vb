' Shows an image's EXIF properties in a modal dialog with one label and text box per property, and
' writes confirmed edits back into that image. ShowPictureProperties reads the properties through
' clsExif and fills the designer's first label and box. It then clones further rows beneath them
' and sizes the form to fit. Editable boxes share one Validated handler, which finds its property
' through the box's Tag and uses the image kept in _img. The handler sets _Changed, which the
' caller receives as the result after the dialog closes.
Imports LibBrabeTro

Public Class frmImgProp
    Implements LibBrabeTro.IFrmLang

    Dim lbls() As Label
    Dim tboxes() As TextBox
    Dim _img As Image
    Dim _F As String
    Dim _Changed As Boolean
    ''' <summary>
    ''' Set once the language texts are applied, so later calls to Initlang return early unless a
    ''' new language is passed in.
    ''' </summary>
    Private Shadows gelang As Boolean

    Public Shadows Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        If Language <> "" Then
            ClsGlobal.Language = Language
            gelang = False
        End If
        If gelang = True Then Exit Sub
        ClsGlobal.InitLang(Me)
        ' German uses BrabeTro.chm, and other languages use BrabeTro.<Language>.chm, for example
        ' BrabeTro.English.chm.
        Me.Help.HelpNamespace = "BrabeTro" & IIf(ClsGlobal.Language = "Deutsch", ".", "." & ClsGlobal.Language & ".") & "chm"
        gelang = True
    End Sub

    ''' <summary>
    ''' Returns False without showing anything when no EXIF properties are read. In both cases the
    ''' form is disposed at the end, so each instance can be shown only once.
    ''' </summary>
    Friend Function ShowPictureProperties(ByRef img As Image, ByVal F As String) As Boolean
        ' Counts rows one-based: row cnt lives at array index cnt - 1, and cnt is raised after
        ' each row is filled.
        Dim cnt As Integer = 1
        Dim pp As clsExif
        pp = New clsExif
        ReDim lbls(cnt - 1)
        ReDim tboxes(cnt - 1)

        Initlang()
        Me.Text = System.IO.Path.GetFileName(F)
        _Changed = False
        'Properties kopieren und hinzufügen ...
        lbls(cnt - 1) = lblProp1
        tboxes(cnt - 1) = txtProp1
        pp.Read(img)
        If Not pp.ExifProperties Is Nothing Then
            _img = img
            _F = F
            ' The extra Size row uses ID -1, which marks it read-only below. Other code treats
            ' this ID as not being a real tag.
            pp.ExifProperties.Add(New clsExif.ExifProperty("Size", img.Size.ToString, -1, clsExif.ExifDataType.Undefined))
            For Each prop As clsExif.ExifProperty In pp.ExifProperties
                If cnt = 1 Then
                    lblProp1.Text = prop.Name
                    txtProp1.Text = prop.Value
                    ' The first row reuses the designer controls, whose Validated handler is
                    ' already attached through Handles.
                    If prop.ID = -1 Then txtProp1.ReadOnly = True
                    txtProp1.Tag = prop
                    cnt += 1
                Else
                    ReDim Preserve lbls(cnt - 1)
                    ReDim Preserve tboxes(cnt - 1)
                    'neue Controls setzen ...
                    lbls(cnt - 1) = New Label
                    tboxes(cnt - 1) = New TextBox
                    ' positionieren ...
                    tboxes(cnt - 1).Anchor = txtProp1.Anchor
                    tboxes(cnt - 1).Tag = prop
                    If prop.ID = -1 Then
                        tboxes(cnt - 1).ReadOnly = True
                    Else
                        ' Only editable rows get the shared handler; it finds the row's property
                        ' through the box's Tag.
                        AddHandler tboxes(cnt - 1).Validated, AddressOf txtProp1_Validated
                    End If
                    With tboxes(cnt - 1)
                        .Text = prop.Value
                        ' Each new row sits 20 pixels below the previous one and copies its
                        ' position and size.
                        .Top = tboxes(cnt - 2).Top + 20
                        .Left = tboxes(cnt - 2).Left
                        .Width = tboxes(cnt - 2).Width
                        .Height = tboxes(cnt - 2).Height
                    End With
                    Me.Controls.Add(tboxes(cnt - 1))
                    With lbls(cnt - 1)
                        .Text = prop.Name
                        .Top = lbls(cnt - 2).Top + 20
                        .Left = lbls(cnt - 2).Left
                        .Width = lbls(cnt - 2).Width
                        .Height = lbls(cnt - 2).Height
                    End With
                    Me.Controls.Add(lbls(cnt - 1))
                    cnt += 1
                End If
            Next
            ' Because cnt is one past the last row, cnt - 2 indexes the last label. For example, a
            ' last label at Top 200 and a 23-pixel button need a client height of 263. Adding
            ' Height minus ClientSize.Height covers the border and title bar.
            Me.Height = lbls(cnt - 2).Top + 30 + Me.btnClose.Height + 10 + Me.Height - Me.ClientSize.Height
            Me.ShowDialog()
            ' Drops the form's reference to the image once the modal dialog has returned.
            _img = Nothing
        End If
        Me.Close()
        Me.Dispose()
        Return _Changed
    End Function

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    Private Function ConvertByteArrToString(ByVal pb() As Byte) As String
        ' Decodes every byte except the last one as UTF-8, then trims surrounding whitespace.
        Return System.Text.ASCIIEncoding.UTF8.GetString(pb, 0, pb.Length - 1).Trim()
    End Function

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub txtProp1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProp1.Validated
        Dim tb As TextBox
        Dim prop As clsExif.ExifProperty
        tb = sender
        prop = tb.Tag
        ' Only a box edited since it was filled or last left asks, once per edit; answering No
        ' leaves the image and _Changed untouched.
        If Not tb.Modified Then Exit Sub
        tb.Modified = False
        If MsgBox(String.Format(ClsGlobal.GetLang("SaveProperty", "Möchten Sie die Eigenschaft {0} speichern?", Me), prop.Name), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Dim pi As System.Drawing.Imaging.PropertyItem
            Dim t As clsExif.ExifDataType
            Dim v() As Byte
            ' An existing tag keeps the type it is stored with. A new tag takes the property's
            ' type, with Undefined written as ASCII.
            If clsExif.ContainsProperties(_img) AndAlso Array.IndexOf(_img.PropertyIdList, prop.ID) <> -1 Then
                pi = _img.GetPropertyItem(prop.ID)
                t = pi.Type
            Else
                pi = Nothing
                If prop.Type = clsExif.ExifDataType.Undefined Then
                    t = clsExif.ExifDataType.Ascii_String
                Else
                    t = prop.Type
                End If
            End If
            Select Case t
                Case clsExif.ExifDataType.Ascii_String
                    v = clsExif.GetBytes(tb.Text)
                Case clsExif.ExifDataType.U32bit_twos_comp
                    ' Val reads the leading number and yields 0 for text that does not start with
                    ' one. CInt rounds it, and the result is stored as 4 bytes in the machine's
                    ' byte order.
                    v = BitConverter.GetBytes(CInt(Val(tb.Text)))
                Case clsExif.ExifDataType.Undefined
                    ' Only reached when an existing tag has type Undefined; the text is stored
                    ' null-terminated and retyped as ASCII.
                    v = System.Text.ASCIIEncoding.UTF8.GetBytes(tb.Text & vbNullChar)
                    t = clsExif.ExifDataType.Ascii_String
                Case Else
                    MsgBox(String.Format("PropertyItem Type {0} not implementet!", t), MsgBoxStyle.Exclamation)
                    ' Unsupported types leave the image and _Changed untouched.
                    Exit Sub
            End Select
            ' Writes into the same Image object the caller passed in, so the change is visible to
            ' it after the dialog closes.
            clsExif.SetProperty(_img, prop.ID, v, t)
            _Changed = True
        End If
    End Sub

    Private Sub frmImgProp_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

    End Sub
End Class
