' Bundles one list view entry's path, image, number, length, size and folder/file flags; the full
' constructor sets every field, and the empty one leaves them all at their defaults.
Imports System.Drawing

Public Class LVItemProps
    Public Sub New(ByVal Path As String, ByRef img As Image, ByVal Number As Integer, ByVal Length As Integer, ByVal Size As Size _
                   , ByVal isFolder As Boolean, ByVal isFile As Boolean)
        Me.Path = Path
        Me.Img = img
        Me.Number = Number
        Me.Length = Length
        Me.Size = Size
        Me.isFolder = isFolder
        Me.isFile = isFile
    End Sub
    Public Sub New()

    End Sub
    Public Path As String
    Public Img As Image
    Public Number As Integer
    Public Length As Long
    Public Size As System.Drawing.Size
    Public isFolder As Boolean
    Public isFile As Boolean
End Class
