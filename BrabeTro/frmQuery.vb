''' <summary>
''' A dialog for querying by created and modified date ranges; OK and Cancel set DialogResult and
''' hide the form, and on load all four date pickers are capped at and set to dtCompare.
''' </summary>
Public Class frmQuery
    Implements LibBrabeTro.IFrmLang

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Hide()

    End Sub

    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang

        ' An empty Language keeps the current global setting.
        If Language <> "" Then LibBrabeTro.ClsGlobal.Language = Language
        LibBrabeTro.ClsGlobal.InitLang(Me)

    End Sub

    ''' <summary>
    ''' This is set when the form object is created. The Load handler reads it, so a caller can
    ''' assign another date before showing the form.
    ''' </summary>
    Public dtCompare As Date = Now

    Private Sub frmQuery_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        dtCreatedFrom.MaxDate = dtCompare
        dtModifiedFrom.MaxDate = dtCompare
        dtCreatedTo.MaxDate = dtCompare
        dtModifiedTo.MaxDate = dtCompare

        dtCreatedFrom.Value = dtCompare
        dtModifiedFrom.Value = dtCompare
        dtCreatedTo.Value = dtCompare
        dtModifiedTo.Value = dtCompare
    End Sub

End Class
