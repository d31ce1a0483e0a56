''' <summary>
''' Logon dialog whose OK and Cancel buttons both only close the form. OK stays usable only while
''' both the user name and the password boxes hold text. Labels are localized on load.
''' </summary>
Public Class frmLogon
    Implements IFrmLang

    Private Sub OK_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) _
    Handles OK.Click
        Me.Close()
    End Sub

    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        ClsGlobal.InitLang(Me, 0, "")
    End Sub

    Private Sub Cancel_Click _
        (ByVal sender As System.Object, _
        ByVal e As System.EventArgs) _
        Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' One handler serves both boxes, so the OK state is recomputed after every edit to either.
    ''' </summary>
    Private Sub txtPasswordUsername_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUserName.TextChanged, txtPassword.TextChanged
        CheckOK()
    End Sub

    Private Sub CheckOK()
        ' Any character counts, including spaces.
        If txtPassword.Text.Length > 0 AndAlso txtUserName.Text.Length > 0 Then
            OK.Enabled = True
        Else
            OK.Enabled = False
        End If
    End Sub

    Private Sub frmLogon_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Initlang("")
    End Sub
End Class
