' Settings dialog that keeps paired controls in sync, checks the RAW file extension and lets the
' user pick program files through file dialogs. The caller reads the results after OK or Cancel
' hides the form, including the public SendToPath. Load runs Initlang, which sets the interface
' language and points the help file at the language-specific CHM.
Option Strict On

Imports System.IO
Imports LibBrabeTro

Public Class frmSettings2
    Implements IFrmLang
    ''' <summary>
    ''' German uses BrabeTro.chm; any other language uses BrabeTro.&lt;language&gt;.chm.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        ' An empty argument keeps the current language and only reapplies it to the form.
        If Language <> "" Then
            clsglobal.Language(True) = Language
        End If
        clsglobal.InitLang(Me, 0, "")
        'Optionen wird als eigene Hilfedatei angezeigt
        Help.HelpNamespace = "BrabeTro" & _
            If(clsglobal.Language(True) = "Deutsch", ".", "." & clsglobal.Language(True) & ".") & "chm"
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Hiding instead of closing keeps this instance and its control values available to the
        ' caller.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Hide()
    End Sub

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    Private Sub btnSelProgr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelProgr.Click
        Using ofd As New OpenFileDialog
            ofd.CheckFileExists = True
            ofd.Filter = clsGlobal.GetLang("Executables", "Ausführbare Dateien", Me) & _
                "(*.EXE;*.BAT;*.COM)|*.exe;*.bat;*.com"
            ' A path is taken only if the user confirmed and the file still exists.
            If ofd.ShowDialog = DialogResult.OK AndAlso IO.File.Exists(ofd.FileName) Then
                txtRAWProgram.Text = ofd.FileName
            End If
        End Using
    End Sub

    Private Sub txtRAWExt_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtRAWExt.Validating
        'überprüfen ob erstes zeichen gleich "." ist
        If txtRAWExt.Text.Length > 1 AndAlso txtRAWExt.Text.Substring(0, 1) = "." Then
            e.Cancel = False
        Else
            e.Cancel = True
        End If

    End Sub

    Private Sub tbCompr_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbCompr.ValueChanged
        ' The trackbar and spinner mirror each other. Because ValueChanged fires only on a real
        ' change, the echoed assignment stops after one round.
        nudCompression.Value = tbCompr.Value
    End Sub

    Private Sub nudCompression_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudCompression.ValueChanged
        tbCompr.Value = CInt(nudCompression.Value)
    End Sub

    Private Sub frmSettings2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Initlang()
    End Sub

    Private Sub nudAutoCorrectThreshhold_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudAutoCorrectThreshhold.ValueChanged
        ' The trackbar stores the threshold scaled by 10000, so 0.0123 becomes 123.
        tbAutoCorrectThreshhold.Value = CInt(nudAutoCorrectThreshhold.Value * 10000D)
    End Sub

    Private Sub tbAutoCorrectThreshhold_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbAutoCorrectThreshhold.ValueChanged
        ' Dividing by 10000 reverses the scaling, so 123 gives back 0.0123.
        nudAutoCorrectThreshhold.Value = CDec(tbAutoCorrectThreshhold.Value / 10000)
    End Sub

    ''' <summary>
    ''' Holds the file chosen for the send-to option. It is empty when that option is unchecked or
    ''' the dialog was cancelled.
    ''' </summary>
    Public SendToPath As String
    Private Sub chkSendTo_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSendTo.CheckedChanged
        'Pfad auswählen zur send to batch datei
        If Me.Visible Then
            If chkSendTo.Checked Then
                'auswahldialog
                Dim tmpInitDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                Using ofd As New OpenFileDialog
                    ofd.Filter = clsGlobal.GetLang("Executables", "Ausführbare Dateien", Me) & _
                        "(*.EXE;*.BAT;*.COM)|*.exe;*.bat;*.com"
                    ofd.InitialDirectory = tmpInitDir
                    Dim tmpRes As DialogResult = ofd.ShowDialog
                    ofd.CheckFileExists = True
                    If tmpRes = DialogResult.OK Then
                        SendToPath = ofd.FileName
                    Else
                        SendToPath = ""
                        ' Unchecking re-enters this handler through the Else branch, which clears
                        ' SendToPath again.
                        chkSendTo.Checked = False
                    End If
                End Using
            Else
                SendToPath = ""
            End If
        End If
    End Sub
End Class
