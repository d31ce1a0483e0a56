''' <summary>
'''Form für das Bearbeiten der Bildbeschreibung. 
''' </summary>
Public Class frmEdit
	Implements IFrmLang

    ''' <summary>
    ''' Edit-Eigenschaft
    ''' </summary>
    ''' <param name="sText">Übergabe des Textes, Rückgabe des neuen wenn bearbeitet und übernommen.</param>
    ''' <param name="Changed">Rückgabe on der Text geändert wurde</param>
    ''' <returns>Returns the new String.</returns>
    ''' <remarks>Modale Eigenschaft. Wird als Function aufgerufen. Kann nur verändert oder nicht verändert verlassen werden.</remarks>
    Friend Function Edit(ByVal sText As String, Optional ByVal Caption As String = "frmEdit", Optional ByRef Changed As Boolean = False) As String
        Dim DoNochmal As Boolean = False
        Dim Ret As String
        Dim mbResult As MsgBoxResult
        txtEdit.Text = sText
        Ret = ""
        Me.Text = Caption
        ' Cancel shows the same form again. Close on a form shown with ShowDialog only hides it,
        ' so the text box keeps the unsaved edits.
        Do
            DoNochmal = False
            ShowDialog()
            ' sText must not be Nothing. The ordinal, case-sensitive comparison prompts on any
            ' difference, even whitespace.
            If sText.Equals(txtEdit.Text) = False Then
                mbResult = MsgBox(ClsGlobal.GetLang("SaveChanges", "Änderungen speichern?", Me), MsgBoxStyle.YesNoCancel)
                If mbResult = MsgBoxResult.Yes Then
                    'Änderungen übernehmen
                    Ret = txtEdit.Text
                    Changed = True
                ElseIf mbResult = MsgBoxResult.No Then
                    'Keine Änderungen übernehmen, alten Text zurueckgeben
                    Ret = sText
                    Changed = False
                ElseIf mbResult = MsgBoxResult.Cancel Then
                    DoNochmal = True
                End If
            Else
                ' Changed is not assigned here, so it keeps the value the caller passed.
                Ret = sText
            End If
        Loop While DoNochmal = True
        Return (Ret)
    End Function

    ''' <summary>
    ''' KLick-Handler für mnuClose
    ''' </summary>
    ''' <param name="sender">Aufrufendes Objekt</param>
    ''' <param name="e">Event args</param>
    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        ' Control returns to ShowDialog in Edit, which then checks for changes.
        Me.Close()
    End Sub

    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        ' An empty Language keeps the current setting.
        If Language <> "" Then
            ClsGlobal.Language(True) = Language
        End If
		ClsGlobal.InitLang(Me, 0, "")
        Try
            ' For example, "Deutsch" gives "BrabeTro.chm" and "English" gives
            ' "BrabeTroEnglish.chm".
            Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language(True) = "Deutsch", ".", ClsGlobal.Language(True) & ".") & "chm"
        Catch

        End Try
	End Sub

    Private Sub frmEdit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Initlang()
    End Sub
End Class
