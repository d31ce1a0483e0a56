' Adds a fixed amount to each colour channel of a bitmap in place, spreading the rows over
' thread-pool work items. Start fills a clamped table per channel with CalculateValues and locks
' the bitmap as 24bpp. It then gives each clsEditColor worker the shared table, the scan pointer
' and a band of rows, and queues the worker on the ThreadPool. It spins on Finished and unlocks
' the bitmap only when every worker is done, because workers write through the locked pointer.
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class clsThreadColor
    Private _colEditColor As New ObjectModel.Collection(Of clsEditColor)
    ''' <summary>
    ''' The first index is the byte position in a 24bpp pixel (0 blue, 1 green, 2 red), and the
    ''' second is the old channel value.
    ''' </summary>
    Public ar(2, 255) As Byte
    Public Sub CalculateValues(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer)
        Dim myByte As Integer
        For i As Integer = 0 To 255
            ' Clamped before CByte, which would overflow outside 0..255. With red +30, 240 maps to
            ' 255 and 10 maps to 40; with red −20, 10 maps to 0.
            myByte = Math.Max(0, Math.Min(255, (CInt(i + red))))
            ar(2, i) = CByte(myByte)
            myByte = Math.Max(0, Math.Min(255, (CInt(i + green))))
            ar(1, i) = CByte(myByte)
            myByte = Math.Max(0, Math.Min(255, (CInt(i + blue))))
            ar(0, i) = CByte(myByte)
        Next
    End Sub
    ''' <summary>
    ''' True when no worker in colEditColor is unfinished, and so also True for an empty collection.
    ''' </summary>
    Public ReadOnly Property Finished() As Boolean
        Get
            For Each c As clsEditColor In Me.colEditColor
                If Not c.Finished Then Return False
            Next
            Return True
        End Get
    End Property
    ''' <summary>
    ''' red, green and blue are added to their own channels, and negative amounts darken. The table
    ''' clamps the results, so any amount is accepted.
    ''' </summary>
    Public Function Start(ByVal ThreadCount As Integer, _
                          ByVal b As Bitmap, _
                          ByVal red As Integer, _
                          ByVal green As Integer, _
                     ByVal blue As Integer) As Boolean
        Dim manual As New AutoResetEvent(False)
        Dim bmd As BitmapData
        Dim clsEditColor As clsEditColor = Nothing
        Dim Height As Integer = b.Height, Width As Integer = b.Width
        Dim Ptr As IntPtr
        Dim LineOffs As Integer
        CalculateValues(red, green, blue)
        bmd = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
        LineOffs = bmd.Stride - b.Width * 3
        Ptr = bmd.Scan0
        For i As Integer = 1 To ThreadCount
            ' Removes at most one finished worker per pass. The previous worker object is reused
            ' only if it has already finished.
            For Each re As clsEditColor In colEditColor
                If re.Finished Then
                    colEditColor.Remove(re)
                    Exit For
                End If
            Next
            If clsEditColor Is Nothing OrElse Not clsEditColor.Finished Then
                clsEditColor = New clsEditColor
            End If
            Dim BMheighttmp As Integer
            Dim threadHeightStart As Integer
            Dim threadHeightEnd As Integer
            If ThreadCount > 1 Then
                ' Height 100 with 3 work items gives bands 0-32, 33-65 and 66-99. The last band
                ' takes the remainder.
                BMheighttmp = Int(Height / ThreadCount)
                threadHeightStart = (i - 1) * BMheighttmp
                If i = ThreadCount Then
                    threadHeightEnd = Height
                Else
                    threadHeightEnd = i * BMheighttmp
                End If
            Else
                threadHeightStart = 0
                threadHeightEnd = Height
            End If
            Dim Offset As Integer = 0
            If i > 1 Then
                ' Equals threadHeightStart × Stride, the first byte of the band's first row.
                Offset = threadHeightStart * Width * 3 + LineOffs * threadHeightStart
            End If
            With clsEditColor
                .Finished = False
                ' Passes a reference to this same table, so refilling it while workers run would
                ' change their output mid-band.
                .ar = Me.ar
                .Width = b.Width
                .ptr = Ptr
                .threadHeightStart = threadHeightStart
                .threadHeightEnd = threadHeightEnd
                .Offset = Offset
                .LineOffs = LineOffs
            End With
            colEditColor.Add(clsEditColor)
            ' Unlike the red-eye and levels code, this work runs on pool threads. Each worker sets
            ' the event passed as state.
            ThreadPool.QueueUserWorkItem(AddressOf clsEditColor.EditColorStart, manual)
        Next
        Do
            If Finished Then Exit Do
            ' Sleep(0) only yields, so the caller spins here until every band is written.
            ' UnlockBits must come after this loop.
            Threading.Thread.Sleep(0)
        Loop
        b.UnlockBits(bmd)
    End Function
    Public ReadOnly Property colEditColor() As ObjectModel.Collection(Of clsEditColor)
        Get
            Return _colEditColor
        End Get
    End Property
    Public Class clsEditColor
        Public ar(2, 255) As Byte
        Public ptr As IntPtr
        Public threadHeightStart As Integer
        Public threadHeightEnd As Integer
        Public Width As Integer
        Public LineOffs As Integer
        Public Offset As Integer

        Private _finished As Boolean
        Property Finished() As Boolean
            Get
                Return _finished
            End Get
            Set(ByVal Value As Boolean)
                _finished = Value
            End Set
        End Property
        ''' <summary>
        ''' stateInfo must be an AutoResetEvent. Finished turns True only after the band has been
        ''' written.
        ''' </summary>
        Public Sub EditColorStart(ByVal stateInfo As Object)
            EditColor()
            CType(stateInfo, AutoResetEvent).Set()
            _finished = True
        End Sub
        ''' <summary>
        ''' Starting at the band's first byte, Offset moves 3 bytes per pixel and skips LineOffs
        ''' padding after each row. Bytes 0, 1 and 2 map through ar(0), ar(1) and ar(2).
        ''' </summary>
        Public Sub EditColor()
            Dim red, green, blue As Byte
            For ry As Integer = threadHeightStart To threadHeightEnd - 1
                For rx As Integer = 0 To Width - 1
                    blue = Marshal.ReadByte(ptr, Offset)
                    green = Marshal.ReadByte(ptr, Offset + 1)
                    red = Marshal.ReadByte(ptr, Offset + 2)
                    Marshal.WriteByte(ptr, Offset + 0, ar(0, blue))
                    Marshal.WriteByte(ptr, Offset + 1, ar(1, green))
                    Marshal.WriteByte(ptr, Offset + 2, ar(2, red))
                    Offset += 3
                Next
                Offset = Offset + LineOffs
            Next
        End Sub
    End Class
End Class
