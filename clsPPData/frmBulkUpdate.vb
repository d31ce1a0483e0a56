' Dialog for choosing one field to bulk-update: typing in the comment, description or
' standard-name box selects that box's option, and the EXIF checkbox can only be used while the
' comment or description option is checked. OK and Cancel set DialogResult and close the form, so
' the caller reads the chosen option and texts afterwards.
Imports LibBrabeTro.ClsGlobal

Public Class frmBulkUpdate
    Implements LibBrabeTro.IFrmLang
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initlang()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txtNewCat_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    End Sub

    ''' <summary>
    ''' A non-empty Language is stored globally first, so the next call labels the form in that
    ''' language; an empty string keeps the current one.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.InitLang
        If Language <> "" Then
            LibBrabeTro.ClsGlobal.Language(True) = Language
        End If
        LibBrabeTro.ClsGlobal.InitLang(Me, 0, "")
    End Sub



    ''' <summary>
    ''' Typing selects the matching option, so the chosen field follows the box last edited.
    ''' </summary>
    Private Sub txtComment_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtComment.TextChanged
        optComment.Checked = True
    End Sub

    Private Sub txtDescription_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDescription.TextChanged
        optDescription.Checked = True
    End Sub

    Private Sub txtStdName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtStdName.TextChanged
        optStdName.Checked = True
    End Sub

    ''' <summary>
    ''' Checking the other option stops EXIF from being disabled when the choice moves from comment
    ''' to description.
    ''' </summary>
    Private Sub optComment_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optComment.CheckedChanged
        If optComment.Checked = True Then
            chkUpdateExif.Enabled = True
        ElseIf optDescription.Checked = False Then
            chkUpdateExif.Enabled = False
            chkUpdateExif.Checked = False
        End If
    End Sub

    Private Sub optDescription_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDescription.CheckedChanged
        If optDescription.Checked = True Then
            chkUpdateExif.Enabled = True
        ElseIf optComment.Checked = False Then
            chkUpdateExif.Enabled = False
            chkUpdateExif.Checked = False
        End If
    End Sub
End Class
