' Holds per-channel and grey pixel counts of an image, and returns any count as a fraction of the
' Pixel total.
Imports System.Drawing.Imaging

Partial Public Structure Histogram
    Public HistRed() As Long
    Public HistGreen() As Long
    Public HistBlue() As Long
    Public HistGrey() As Long
    ''' <summary>
    ''' Pixel is the divisor for every normalized property. For example, HistRed(10) = 500 with
    ''' Pixel = 1000 gives 0.5.
    ''' </summary>
    Public Pixel As Long
    Public maxValue As Long
    ''' <summary>
    ''' This is the default indexer, so h(n) gives the red fraction. Because n is a Byte, indices
    ''' stay within 0..255. With Pixel at zero, the Double division yields NaN or infinity rather
    ''' than an exception.
    ''' </summary>
    Default Public ReadOnly Property HistRedNorm(ByVal Number As Byte) As Double
        Get
            Return CDbl(HistRed(Number)) / CDbl(Pixel)
        End Get
    End Property
    Public ReadOnly Property HistBlueNorm(ByVal Number As Byte) As Double
        Get
            Return CDbl(HistBlue(Number)) / CDbl(Pixel)
        End Get
    End Property
    Public ReadOnly Property HistGreenNorm(ByVal Number As Byte) As Double
        Get
            Return CDbl(HistGreen(Number)) / CDbl(Pixel)
        End Get
    End Property
    Public ReadOnly Property HistGreyNorm(ByVal Number As Byte) As Double
        Get
            Return CDbl(HistGrey(Number)) / CDbl(Pixel)
        End Get
    End Property
End Structure
