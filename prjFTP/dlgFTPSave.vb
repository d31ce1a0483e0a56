' A modal dialog with OK and Cancel buttons, each of which sets DialogResult and closes the form.
' Initlang applies the shared localisation to the form.
Imports LibBrabeTro

Public Class dlgFTPSave
  Implements IFrmLang

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub

  Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
    Me.DialogResult = Windows.Forms.DialogResult.OK
    Me.Close()

  End Sub

  Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
    Me.DialogResult = Windows.Forms.DialogResult.Cancel
    Me.Close()

  End Sub

#Region " Init "
  Public Sub Initlang(Optional Language As String = "") Implements IFrmLang.Initlang

    ' The Language argument is not passed on, so every call hands over the same fixed arguments.
    ClsGlobal.InitLang(Me, 0, "")


  End Sub
#End Region 'Init


End Class
