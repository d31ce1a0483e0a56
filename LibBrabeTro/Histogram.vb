''' <summary>
''' Holds 256-entry counts for each colour channel and for grey, plus a pixel total. Each Norm
''' property, with red as the default indexer, returns a count divided by Pixel, so the arrays must
''' be allocated first, and a Pixel of zero yields NaN or infinity.
''' </summary>
Public Structure Histogram
    Public HistRed() As Long
    Public HistGreen() As Long
    Public HistBlue() As Long
    Public HistGrey() As Long
    Public Pixel As Long
    Public maxValue As Long
    Default Public ReadOnly Property HistRedNorm(ByVal Number As Byte) As Double
        Get
            Return Me.HistRed(Number) / Me.Pixel
        End Get
    End Property
    Public ReadOnly Property HistBlueNorm(ByVal Number As Byte) As Double
        Get
            Return Me.HistBlue(Number) / Me.Pixel
        End Get
    End Property
    Public ReadOnly Property HistGreenNorm(ByVal Number As Byte) As Double
        Get
            Return Me.HistGreen(Number) / Me.Pixel
        End Get
    End Property
    Public ReadOnly Property HistGreyNorm(ByVal Number As Byte) As Double
        Get
            Return Me.HistGrey(Number) / Me.Pixel
        End Get
    End Property
End Structure
