' A modal dialog where the user picks one of several options (a new category, a comment or a
' description), each with its own text box. Typing in a text box checks that box's option. The
' EXIF checkbox is enabled only while the comment or description option is checked. OK and Cancel
' set DialogResult before closing, so the caller can read the outcome.
Imports System.ComponentModel
Imports LibBrabeTro.ClsGlobal

Public Class frmInsertFolder
    Implements LibBrabeTro.IFrmLang

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initlang()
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
    ''' Keeps focus in the box while the new-category option is checked and no name is given, so an
    ''' empty category name cannot be submitted.
    ''' </summary>
    Private Sub txtNewCat_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtNewCat.Validating
        If Me.optCreateNewCat.Checked AndAlso String.IsNullOrEmpty(txtNewCat.Text) Then
            MsgBox(GetLang("EmptyNewCatNotValid", "Sie müssen einen Namen für die neue Kategorie eingeben!", Me))
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' A non-empty language is stored globally before this form's texts are translated.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        If Language <> "" Then
            LibBrabeTro.ClsGlobal.Language(True) = Language
        End If
        LibBrabeTro.ClsGlobal.InitLang(Me, 0, "")
    End Sub

    Private Sub txtNewCat_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNewCat.TextChanged
        optCreateNewCat.Checked = True
    End Sub

    Private Sub txtComment_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtComment.TextChanged
        optComment.Checked = True
    End Sub

    Private Sub txtDescription_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDescription.TextChanged
        optDescription.Checked = True
    End Sub

    ''' <summary>
    ''' Both options share this handler, so unchecking either one rechecks the pair and disables the
    ''' EXIF box only when neither is checked.
    ''' </summary>
    Private Sub optComment_Description_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optComment.CheckedChanged, optDescription.CheckedChanged
        If optComment.Checked OrElse optDescription.Checked Then
            chkUpdateExif.Enabled = True
        Else
            chkUpdateExif.Enabled = False
        End If
    End Sub


End Class
