''' <summary>
''' Carries the paths in fdl, which are fixed at construction. DeleteSuccessful starts False.
''' </summary>
Public Class DeleteFilesEventArgs
    Inherits EventArgs

    Public ReadOnly fdl() As String
    Public DeleteSuccessful As Boolean
    Public Sub New(ByVal fdl() As String)
        Me.fdl = fdl
    End Sub
End Class
