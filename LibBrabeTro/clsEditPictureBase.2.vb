''' <summary>
''' Applies a 256-entry byte lookup table in place to a band of rows of a 24-bit image in unmanaged
''' memory. EditPicture walks the rows from threadHeightStart up to but not including
''' threadHeightEnd, and replaces each of the three bytes of each pixel with ar at that byte's
''' value. EditPictureStart is the thread-pool entry point: it runs the band, signals the
''' AutoResetEvent passed as state, and then sets Finished.
''' </summary>
Public Class clsEditPictureBase
    Private _finished As Boolean
    Public ar(255) As Byte
    Public ptr As IntPtr
    Public threadHeightStart As Integer
    Public threadHeightEnd As Integer
    Public Width As Integer
    Public LineOffs As Integer
    Public Offset As Integer

    Public Property Finished() As Boolean
        Get
            Return _finished
        End Get
        Set(ByVal value As Boolean)
            _finished = value
        End Set
    End Property

    Public Sub EditPictureStart(ByVal stateInfo As Object)
        EditPicture()
        CType(stateInfo, System.Threading.AutoResetEvent).Set()
        _finished = True
    End Sub

    Public Sub EditPicture()
        Dim b, g, r As Byte
        Dim x, y As Integer

        For y = threadHeightStart To threadHeightEnd - 1
            For x = 0 To Width - 1
                b = System.Runtime.InteropServices.Marshal.ReadByte(ptr, Offset)
                g = System.Runtime.InteropServices.Marshal.ReadByte(ptr, Offset + 1)
                r = System.Runtime.InteropServices.Marshal.ReadByte(ptr, Offset + 2)

                System.Runtime.InteropServices.Marshal.WriteByte(ptr, Offset, ar(b))
                System.Runtime.InteropServices.Marshal.WriteByte(ptr, Offset + 1, ar(g))
                System.Runtime.InteropServices.Marshal.WriteByte(ptr, Offset + 2, ar(r))

                ' Offset advances and is never reset, so a worker reused for another run needs a
                ' fresh Offset; after each row it also skips LineOffs padding bytes.
                Offset += 3
            Next
            Offset += LineOffs
        Next
    End Sub
End Class
