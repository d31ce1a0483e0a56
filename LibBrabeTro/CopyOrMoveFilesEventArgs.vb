''' <summary>
''' Carries the paths in fdl, whether to copy or move them, and an optional target Path. The
''' constructor never sets CopySuccessful, so it starts False.
''' </summary>
Public Class CopyOrMoveFilesEventArgs
    Inherits EventArgs

    Public fdl() As String
    Public CopyOrMove As ClsGlobal.enumCopyMove
    Public Path As String
    Public CopySuccessful As Boolean

    Public Sub New(ByVal fdl() As String, _
                   ByVal CopyOrMove As ClsGlobal.enumCopyMove, _
                   Optional ByVal path As String = Nothing)
        Me.fdl = fdl
        Me.CopyOrMove = CopyOrMove
        Me.Path = path
    End Sub
End Class
