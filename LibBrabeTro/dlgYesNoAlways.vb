''' <summary>
''' Asks a yes / no / always / never / cancel question. One instance may ask several times.
''' </summary>
Public Class dlgYesNoAlways
    Implements IFrmLang

    ''' <summary>
    ''' alwaysyes and alwaysno are the answers "always" and "never", which callers keep so they
    ''' need not ask again. undefined means not asked yet.
    ''' </summary>
    Public Enum enumYesNoAlways
        undefined
        yes
        no
        alwaysyes
        alwaysno
        Cancel
    End Enum

    Private _Answer As enumYesNoAlways

    ''' <summary>
    ''' Shows message modally and returns the answer; closing the window counts as Cancel.
    ''' </summary>
    Public Function Alert(ByVal message As String) As enumYesNoAlways
        Initlang("")
        lblDialog.Text = message
        _Answer = enumYesNoAlways.Cancel
        ShowDialog()
        Return _Answer
    End Function

    Private Sub btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYes.Click, btnNo.Click, btnAlways.Click, btnNever.Click, btnCancel.Click
        If sender Is btnYes Then
            _Answer = enumYesNoAlways.yes
        ElseIf sender Is btnNo Then
            _Answer = enumYesNoAlways.no
        ElseIf sender Is btnAlways Then
            _Answer = enumYesNoAlways.alwaysyes
        ElseIf sender Is btnNever Then
            _Answer = enumYesNoAlways.alwaysno
        Else
            _Answer = enumYesNoAlways.Cancel
        End If
        Me.Close()
    End Sub

    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        ClsGlobal.InitLang(Me, 0, "")
    End Sub
End Class
