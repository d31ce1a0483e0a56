''' <summary>
''' Event data for file operations: both types carry the affected paths in fdl and a writable
''' success flag, and the copy/move type adds the operation kind and an optional target path that
''' defaults to Nothing.
''' </summary>
Public Class CopyOrMoveFilesEventArgs
    Inherits EventArgs
    Public fdl As String()
    Public CopyOrMove As ClsGlobal.enumCopyMove
    Public Path As String
    Public CopySuccessful As Boolean


    Public Sub New(ByVal fdl As String(), ByVal CopyOrMove As ClsGlobal.enumCopyMove, Optional ByVal path As String = Nothing)
        Me.fdl = fdl
        Me.CopyOrMove = CopyOrMove
        Me.Path = path
    End Sub
End Class

Public Class DeleteFilesEventArgs
    Inherits EventArgs
    Public ReadOnly fdl() As String
    Public DeleteSuccessful As Boolean
    Public Sub New(ByVal fdl() As String)
        Me.fdl = fdl
    End Sub
End Class
