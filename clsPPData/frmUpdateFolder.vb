''' <summary>
''' A dialog for choosing how to update a folder. Typing in the new-category, comment or description
''' box selects that box's option, and the EXIF checkbox is enabled only while the description or
''' comment option is checked. OK and Cancel set DialogResult and close the form, and the form's
''' texts are localized when it is constructed.
''' </summary>
Public Class frmUpdateFolder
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

    Private Sub txtNewCat_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)

    End Sub

    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        ' An empty argument keeps the current ClsGlobal.Language. Any other value replaces it
        ' before the form's texts are applied.
        If Language <> "" Then LibBrabeTro.ClsGlobal.Language = Language

        LibBrabeTro.ClsGlobal.InitLang(Me)
    End Sub

    Private Sub txtNewCat_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNewCat.TextChanged
        ' Editing a text box selects its option, so the user does not have to click it first.
        optCreateNewCat.Checked = True
    End Sub

    Private Sub txtComment_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtComment.TextChanged
        optComment.Checked = True
    End Sub

    Private Sub txtDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDescription.TextChanged
        optDescription.Checked = True
    End Sub

    Private Sub optDescription_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDescription.CheckedChanged
        ' This handler and the one for optComment run the same test, so the checkbox state is the
        ' same whichever option's change fires last.
        If optDescription.Checked OrElse optComment.Checked Then
            chkUpdateExif.Enabled = True
        Else
            chkUpdateExif.Enabled = False
        End If
    End Sub

    Private Sub optComment_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optComment.CheckedChanged
        If optDescription.Checked OrElse optComment.Checked Then
            chkUpdateExif.Enabled = True
        Else
            chkUpdateExif.Enabled = False
        End If
    End Sub

End Class
