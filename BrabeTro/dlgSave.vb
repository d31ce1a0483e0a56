' Alert calls Initlang for the texts, copies the caller's flags into the check boxes and shows the
' form modally. Only a Yes result copies the boxes back and returns Save. Any other result returns
' DontSave and leaves the caller's flags as they were.
Imports LibBrabeTro

''' <summary>
''' Asks whether the unsaved pictures are saved. The three options are shown as check boxes with
''' the caller's values and handed back through the ByRef arguments.
''' </summary>
Public Class dlgSave
    Implements IFrmLang

    Public Enum enumSave
        Save
        DontSave
    End Enum

    Public Function Alert(ByVal Message As String, ByRef blnPrompt As Boolean, ByRef blnOverwrite As Boolean, ByRef blnShowItemInViewer As Boolean) As enumSave
        Initlang()
        lblDialog.Text = Message
        chkPrompt.Checked = blnPrompt
        chkOverwrite.Checked = blnOverwrite
        chkShowInViewer.Checked = blnShowItemInViewer
        ' Any result but Yes, including closing the window, discards whatever the user ticked.
        If Me.ShowDialog() <> DialogResult.Yes Then Return enumSave.DontSave
        blnPrompt = chkPrompt.Checked
        blnOverwrite = chkOverwrite.Checked
        blnShowItemInViewer = chkShowInViewer.Checked
        Return enumSave.Save
    End Function

    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        ' An empty Language keeps the current language. The texts below are set on every call,
        ' after ClsGlobal.InitLang has run.
        If Language <> "" Then ClsGlobal.Language = Language
        ClsGlobal.InitLang(Me)
        Me.Text = ClsGlobal.GetLang("dlgSaveTitle", "Änderungen speichern", Me)
        chkPrompt.Text = ClsGlobal.GetLang("chkPrompt", "Für jedes Bild nach dem Dateinamen fragen", Me)
        chkOverwrite.Text = ClsGlobal.GetLang("chkOverwrite", "Vorhandene Dateien überschreiben", Me)
        chkShowInViewer.Text = ClsGlobal.GetLang("chkShowInViewer", "Bilder beim Speichern im Betrachter zeigen", Me)
        btnSave.Text = ClsGlobal.GetLang("btnSave", "Speichern", Me)
        btnDontSave.Text = ClsGlobal.GetLang("btnDontSave", "Nicht speichern", Me)
    End Sub
End Class
