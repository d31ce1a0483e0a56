' Start fills the per-channel table, locks the bitmap as 24bpp and gives each clsEditColor worker
' a row band, the pointer to the locked bits and a byte offset to its first row. All workers share
' the same table array, so the table must be complete before any thread starts. Start spins until
' Finished reports every worker done, then unlocks the bits.
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Adds a fixed offset to each colour channel of a bitmap in place. The rows are split into bands
''' and each band is handled by a worker thread.
''' </summary>
Public Class clsThreadColor
    Public Class clsEditColor
        Private _finished As Boolean
        Public Property Finished() As Boolean
            Get
                Return _finished
            End Get
            Set(ByVal value As Boolean)
                _finished = value
            End Set
        End Property
        ''' <summary>
        ''' Indexed as (channel, old value), with channel 0 blue, 1 green and 2 red; Start replaces
        ''' this array with the parent's table.
        ''' </summary>
        Public ar(2, 255) As Byte
        Public ptr As IntPtr
        Public threadHeightStart As Integer
        Public threadHeightEnd As Integer
        Public Width As Integer
        Public LineOffs As Integer
        Public Offset As Integer
        ''' <summary>
        ''' Start polls Finished rather than waiting on the event, so setting the flag is what ends
        ''' its wait.
        ''' </summary>
        Public Sub EditColorStart(stateInfo As Object)
            EditColor()
            CType(stateInfo, AutoResetEvent).Set()
            _finished = True
        End Sub
        ''' <summary>
        ''' Offset must point at the first byte of row threadHeightStart. It advances three bytes
        ''' per pixel (stored blue, green, red) and LineOffs bytes per row, so a second call without
        ''' resetting Offset would run past the band.
        ''' </summary>
        Public Sub EditColor()
            Dim b, g, r As Byte
            For j = threadHeightStart To threadHeightEnd - 1
                For i = 0 To Width - 1
                    b = Marshal.ReadByte(ptr, Offset)
                    g = Marshal.ReadByte(ptr, Offset + 1)
                    r = Marshal.ReadByte(ptr, Offset + 2)
                    Marshal.WriteByte(ptr, Offset, ar(0, b))
                    Marshal.WriteByte(ptr, Offset + 1, ar(1, g))
                    Marshal.WriteByte(ptr, Offset + 2, ar(2, r))
                    Offset += 3
                Next
                Offset += LineOffs
            Next
        End Sub
    End Class

    Private _colEditColor As Collection(Of clsEditColor)
    Public ar(2, 255) As Byte

    Public Sub New()
        _colEditColor = New Collection(Of clsEditColor)
    End Sub
    ''' <summary>
    ''' Each entry is the value plus the offset, clamped to 0..255: with red = 40, ar(2, 230) = 255;
    ''' with red = -40, ar(2, 10) = 0.
    ''' </summary>
    Public Sub CalculateValues(red As Integer, green As Integer, blue As Integer)
        For i = 0 To 255
            ar(2, i) = Math.Max(0, Math.Min(255, i + red))
            ar(1, i) = Math.Max(0, Math.Min(255, i + green))
            ar(0, i) = Math.Max(0, Math.Min(255, i + blue))
        Next
    End Sub
    ''' <summary>
    ''' Also true when no worker has been added yet.
    ''' </summary>
    Public ReadOnly Property Finished() As Boolean
        Get
            For Each tc As clsEditColor In Me.colEditColor
                If Not tc.Finished Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property
    Public Function Start(ThreadCount As Integer, b As Bitmap, red As Integer, green As Integer, blue As Integer) As Boolean
        Dim arEvts As New AutoResetEvent(False)
        Dim bmpData As BitmapData
        Dim ec As clsEditColor = Nothing
        Dim threadHeight As Integer
        Dim Height As Integer = b.Height
        Dim ThreadScanLines As Integer
        Dim ScanLinesLast As Integer
        Dim ptr As IntPtr
        Dim OffsetLast As Integer
        Dim LineOffs As Integer
        Dim Width As Integer = b.Width

        CalculateValues(red, green, blue)
        ' LockBits with 24bpp gives three bytes per pixel; with a width of 10 (30 bytes) and a
        ' Stride of 32, LineOffs = 2.
        bmpData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
        LineOffs = bmpData.Stride - b.Width * 3
        ptr = bmpData.Scan0

        For i As Integer = 1 To ThreadCount

            ' Takes out a finished worker for reuse; if none is found, ec is left unfinished or
            ' Nothing and a new worker is made.
            For Each ec In Me.colEditColor
                If ec.Finished Then
                    Me.colEditColor.Remove(ec)
                    Exit For
                End If
            Next

            If ec Is Nothing OrElse Not ec.Finished Then
                ec = New clsEditColor
            End If

            If ThreadCount > 1 Then
                ' With Height 100 and three threads the bands are 0-33, 33-66 and 66-100; the last
                ' band also takes the rows left over by integer division.
                threadHeight = Height \ ThreadCount
                ScanLinesLast = (i - 1) * threadHeight
                If i = ThreadCount Then
                    ThreadScanLines = Height
                Else
                    ThreadScanLines = i * threadHeight
                End If
            Else
                ScanLinesLast = 0
                ThreadScanLines = Height
            End If

            OffsetLast = 0
            If i > 1 Then
                ' Rows before the band times the full row length, Width*3 + LineOffs, which equals
                ' Stride: a band starting at row 33 with Stride 32 starts at byte 1056.
                OffsetLast = ScanLinesLast * Width * 3 + LineOffs * ScanLinesLast
            End If

            With ec
                .Finished = False
                .ar = Me.ar
                .Width = b.Width
                .ptr = ptr
                .threadHeightStart = ScanLinesLast
                .threadHeightEnd = ThreadScanLines
                .Offset = OffsetLast
                .LineOffs = LineOffs
            End With

            Me.colEditColor.Add(ec)
            ' A thread of its own, not the thread pool: watcher events can keep every pool thread
            ' waiting on the UI thread, which waits below for the workers.
            Call New Thread(AddressOf ec.EditColorStart).Start(arEvts)
        Next i

        Do
            If Me.Finished Then Exit Do
            Thread.Sleep(0)
        Loop
        b.UnlockBits(bmpData)
        arEvts.Dispose()
        Return True
    End Function
    Public ReadOnly Property colEditColor As Collection(Of clsEditColor)
        Get
            Return _colEditColor
        End Get
    End Property
End Class
