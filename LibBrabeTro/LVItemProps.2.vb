' Bundles what a list entry shows about a file or folder: its path, image, number, byte length,
' pixel size and folder/file flags.
Imports System
Imports System.IO
Imports System.Drawing
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.VisualBasic.CompilerServices

Public Class LVItemProps
    
    Public Path As String
    Public Img As Image
    Public Number As Integer
    Public Length As Long
    Public Size As Size
    Public isFolder As Boolean
    Public isFile As Boolean
    ''' <summary>
    ''' Only the reference passed in img is stored. Length arrives as an Integer and widens into the
    ''' Long field.
    ''' </summary>
    Public Sub New(ByVal Path As String, ByRef img As Image, ByVal Number As Integer, ByVal Length As Integer, ByVal Size As Size, ByVal isFolder As Boolean, ByVal isFile As Boolean)
        Me.Path = Path
        Me.Img = img
        Me.Number = Number
        Me.Length = Length
        Me.Size = Size
        Me.isFolder = isFolder
        Me.isFile = isFile
    End Sub

    ''' <summary>
    ''' Leaves every field at its default, so the caller can fill them in one by one.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
