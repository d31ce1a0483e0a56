' clsThreadResize owns one clsResize and forwards its Finished flag. A caller sets ImageIn and
' IntSize, then runs Size with an AutoResetEvent as state; Size stores the scaled image in
' SizedImage, signals the event and sets Finished.
Imports System.Threading
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class clsThreadResize
    Private _clsResize As clsResize
    Public Sub New()
        _clsResize = New clsResize
    End Sub
    Public Property Finished() As Boolean
        Get
            Return _clsResize.Finished
        End Get
        Set
            _clsResize.Finished = Value
        End Set
    End Property
    Public ReadOnly Property clsResize() As clsResize
        Get
            Return _clsResize
        End Get
    End Property
End Class
Public Class clsResize
    Private _finished As Boolean
    Public ImageIn As Image
    Public SizedImage As Image
    Public IntSize As Integer
    Public Property Finished() As Boolean
        Get
            Return _finished
        End Get
        Set
            _finished = Value
        End Set
    End Property
    Public Sub Size(ByVal stateInfo As Object)
        Me.SizedImage = Me.SizeImage(Me.IntSize, Me.ImageIn)
        CType(stateInfo, AutoResetEvent).Set()
        Me._finished = True
    End Sub
    Function SizeImage(ByVal size As Integer, ByRef img As Image) As Image
        gStatus = "clsGrafics.SizeImage Start"
        Dim OldSize As Size
        Dim NewSize As Size
        OldSize = img.Size
        NewSize = New Size(size, size)
        ' Only an exact size x size match returns the input object itself rather than a new
        ' bitmap.
        If OldSize = NewSize Then
            Return img
        End If

        Dim IntHeight As Integer
        Dim IntWidth As Integer
        Dim DblRelation As Double
        Dim NewBmp As Bitmap
        Dim SmallerGr As Graphics

        ' Scales the longer side to size and keeps the aspect ratio: 400x300 into 200 gives
        ' 200x150, and 300x400 gives 150x200. A square image takes the else branch and becomes
        ' size x size.
        DblRelation = CDbl(img.Width) / CDbl(img.Height)
        If DblRelation > 1 Then
            IntWidth = size
            IntHeight = size / DblRelation
        Else
            IntHeight = size
            IntWidth = size * DblRelation
        End If
        ' The new bitmap keeps the source pixel format, except that indexed formats become 32bpp ARGB.
        Dim NewFormat As PixelFormat = img.PixelFormat
        ' Graphics.FromImage throws for indexed pixel formats, so such images are drawn into a
        ' 32bpp ARGB bitmap instead.
        If (NewFormat And PixelFormat.Indexed) <> 0 Then NewFormat = PixelFormat.Format32bppArgb
        NewBmp = New Bitmap(IntWidth, IntHeight, NewFormat)
        SmallerGr = Graphics.FromImage(NewBmp)
        SmallerGr.DrawImage(img, 0, 0, IntWidth, IntHeight)
        SmallerGr.Dispose()
        Copy(img, NewBmp)
        Return NewBmp

    End Function
End Class
