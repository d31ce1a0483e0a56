' Modal OK/Cancel dialog: each button sets the matching DialogResult before closing, and Initlang
' applies the shared language setup to the form.
Imports LibBrabeTro

Public Class dlgFTPSave
    Implements IFrmLang

   Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
      Me.DialogResult = Windows.Forms.DialogResult.OK
      Me.Close()
   End Sub

   Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
      Me.DialogResult = Windows.Forms.DialogResult.Cancel
      Me.Close()
   End Sub
    ''' <summary>
    ''' The Language argument is not passed on.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        LibBrabeTro.ClsGlobal.InitLang(Me)
    End Sub

End Class
