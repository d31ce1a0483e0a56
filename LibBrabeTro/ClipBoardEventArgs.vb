''' <summary>
''' Tells that the clipboard changed; WParam and LParam are those of the window message.
''' </summary>
Public Class ClipBoardEventArgs
    Inherits EventArgs
    Public ReadOnly WParam As IntPtr
    Public ReadOnly LParam As IntPtr

    Public Sub New(ByVal WParam As IntPtr, ByVal LParam As IntPtr)
        Me.WParam = WParam
        Me.LParam = LParam
    End Sub
End Class
