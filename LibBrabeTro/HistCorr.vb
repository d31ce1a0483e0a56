' Groups low and high byte limit pairs, one overall and one per red, green and blue channel, plus
' a grey flag.
#Region "Structure"
Public Structure HistCorr
    Public LowValue As Byte
    Public HighValue As Byte

    Public LowValueRed As Byte
    Public HighValueRed As Byte

    Public LowValueGreen As Byte
    Public HighValueGreen As Byte

    Public LowValueBlue As Byte
    Public HighValueBlue As Byte

    Public blnGrey As Boolean
End Structure
#End Region
