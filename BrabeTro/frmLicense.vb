Imports LibBrabeTro

''' <summary>
''' Shows the licence once per program version (frmMain_Load). Only the Yes button accepts it and
''' returns DialogResult.Yes; No and closing the window return something else, and the program
''' then closes.
''' </summary>
Public Class frmLicense
    Implements IFrmLang

    Private Sub frmLicense_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Initlang()
        txtLicense.Select(0, 0)
    End Sub

    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        If Language <> "" Then ClsGlobal.Language = Language
        ClsGlobal.InitLang(Me)
        Me.Text = ClsGlobal.GetLang("frmLicenseTitle", "Lizenz", Me) & " " & ClsGlobal.AppVersion
        lblAccept.Text = ClsGlobal.GetLang("lblAccept", "Bitte lesen Sie die Lizenz. Nehmen Sie sie an?", Me)
        txtLicense.Text = ClsGlobal.GetLang("LicenseText", "Dieses Programm ist Freeware und darf frei kopiert und weitergegeben werden, solange es unverändert bleibt." & vbCrLf & vbCrLf & _
            "Das Programm wird ohne jede Gewährleistung bereitgestellt. Der Autor haftet nicht für Schäden, die durch die Benutzung des Programms entstehen, insbesondere nicht für den Verlust von Bildern oder Daten." & vbCrLf & vbCrLf & _
            "Machen Sie regelmäßige Backups von wichtigen Daten und Bildern!" & vbCrLf & vbCrLf & _
            "Mit ""Ja"" nehmen Sie diese Lizenz an. Mit ""Nein"" wird das Programm beendet.", Me)
        btnYes.Text = ClsGlobal.GetLang("btnYes", "Ja", Me)
        btnNo.Text = ClsGlobal.GetLang("btnNo", "Nein", Me)
    End Sub
End Class
