' Applies a 256-entry byte lookup table in place to each color byte in a band of rows of a locked
' 24-bit bitmap, reading and writing through an unmanaged pointer. EditPictureStart is the thread
' entry: it runs EditPicture, signals the passed AutoResetEvent, then sets the finished flag. All
' public fields must be set before the thread starts, since Offset is advanced as the loop runs.
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class clsEditPictureBase

    Public ar(255) As Byte
    Public ptr As IntPtr

    '== die Variablen zum vordefinierten Start des Bildes
    Public threadHeightStart As Integer
    Public threadHeightEnd As Integer
    Public Width As Integer
    Public LineOffs As Integer
    Public Offset As Integer
    Private _finished As Boolean
    Public Property Finished() As Boolean
        Get
            Return _finished
        End Get
        Set(ByVal Value As Boolean)
            _finished = Value
        End Set
    End Property
    Public Sub EditPictureStart(ByVal stateInfo As Object)

        EditPicture()
        DirectCast(stateInfo, AutoResetEvent).Set()
        _finished = True

    End Sub


    Public Sub EditPicture()

        Dim r, g, b As Byte
        For iZeile As Integer = threadHeightStart To threadHeightEnd - 1
            '== berechnet die Werte fü Kontra und Helligkeit
            For i As Integer = 0 To Width - 1

                '=== die Originalfarben herausfinden
                r = Marshal.ReadByte(ptr, Offset)
                g = Marshal.ReadByte(ptr, Offset + 1)
                b = Marshal.ReadByte(ptr, Offset + 2)

                '== berehcne die Werte
                Marshal.WriteByte(ptr, Offset, ar(r))
                Marshal.WriteByte(ptr, Offset + 1, ar(g))
                Marshal.WriteByte(ptr, Offset + 2, ar(b))
                Offset = Offset + 3
            Next
            ' Skip the row padding; e.g. width 5 gives 15 pixel bytes, and with a stride of 16
            ' LineOffs is 1.
            Offset = Offset + LineOffs
        Next

    End Sub




End Class
