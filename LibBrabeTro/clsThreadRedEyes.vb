' Lowers the red of strongly red pixels inside a circle to the mean of their green and blue
' values. CalculateValues builds a 256x256 table of rounded-down means. Start locks the bitmap as
' 24bpp, gives each clsRemoveRedEyes worker a row band, the table, the circle and the threshold,
' and queues it on the thread pool. Start then spins until Finished reports every worker done and
' unlocks the bits.
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class clsThreadRedEyes
    Public Class clsRemoveRedEyes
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
        ''' Indexed as (blue, green), each entry giving their mean rounded down; Start replaces this
        ''' array with the parent's table.
        ''' </summary>
        Public ar(255, 255) As Byte
        Public ptr As IntPtr
        Public threadHeightStart As Integer
        Public threadHeightEnd As Integer
        Public Width As Integer
        Public LineOffs As Integer
        Public Offset As Integer
        Public Center As System.Drawing.Point
        Public Radius As Integer
        Public ThreshHold As Double

        Public Sub RedEyesStart(stateInfo As Object)
            RedEyes()
            CType(stateInfo, AutoResetEvent).Set()
            _finished = True
        End Sub
        Public Sub RedEyes()
            Dim b, g, r As Byte
            Dim x, y As Integer
            Dim diffUp, diffDown As Integer
            Dim quo As Double
            For j = threadHeightStart To threadHeightEnd - 1
                For i = 0 To Width - 1
                    x = i - Center.X
                    If i >= Center.X - Radius AndAlso i <= Center.X + Radius Then
                        ' Center and Radius are in bitmap pixel coordinates. For a column inside
                        ' the circle's span, the half-height y = Sqrt(Radius^2 - x^2), rounded to
                        ' Integer, sets which rows are tested: with Center (50, 40), Radius 10 and
                        ' column 56, x = 6, y = 8, so rows 32 to 48 are tested.
                        y = Math.Sqrt(Radius ^ 2 - x ^ 2)
                        diffUp = Center.Y - y
                        diffDown = Center.Y + y
                        If j >= diffUp AndAlso j <= diffDown Then
                            b = Marshal.ReadByte(ptr, Offset)
                            g = Marshal.ReadByte(ptr, Offset + 1)
                            r = Marshal.ReadByte(ptr, Offset + 2)
                            ' Ratio of red to the green-blue mean: r 200, g 60, b 40 gives 200 /
                            ' 50 = 4, which is above the default 1.5, so red becomes ar(40, 60) =
                            ' 50. With green and blue both 0, any red above 0 gives infinity and
                            ' is set to 0, while red 0 gives NaN and fails the test.
                            quo = r / ((CDbl(g) + CDbl(b)) / 2)
                            If quo > ThreshHold Then
                                Marshal.WriteByte(ptr, Offset + 2, ar(b, g))
                            End If
                        End If
                    End If
                    ' Offset moves on for every pixel, tested or not, so it stays aligned with
                    ' column i.
                    Offset += 3
                Next
                Offset += LineOffs
            Next

        End Sub
    End Class
    Private _colRedEyes As Collection(Of clsRemoveRedEyes)
    Public ar(255, 255) As Byte
    Public Sub New()
        _colRedEyes = New Collection(Of clsRemoveRedEyes)
    End Sub
    Public Sub CalculateValues()
        For j As Integer = 0 To 255
            For i As Integer = 0 To 255
                ' Integer division rounds the mean down: ar(40, 61) = 50.
                ar(i, j) = (i + j) \ 2
            Next
        Next
    End Sub
    Public ReadOnly Property Finished() As Boolean
        Get
            For Each tc As clsRemoveRedEyes In Me.colRedEyes
                If Not tc.Finished Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property
    Public Function Start(ThreadCount As Integer, b As Bitmap, center As System.Drawing.Point, radius As Integer, Optional ThreshHold As Double = 1.5) As Boolean
        Dim arEvts As New AutoResetEvent(False)
        Dim bmpData As BitmapData
        Dim mxc As clsRemoveRedEyes = Nothing
        Dim threadHeight As Integer
        Dim Height As Integer = b.Height
        Dim ThreadScanLines As Integer
        Dim ScanLinesLast As Integer
        Dim ptr As IntPtr
        Dim OffsetLast As Integer
        Dim LineOffs As Integer
        Dim Width As Integer = b.Width

        CalculateValues()
        ' Locked as 24bpp, so each pixel is stored as blue, green, red bytes; LineOffs skips the
        ' padding at the end of each Stride.
        bmpData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
        LineOffs = bmpData.Stride - b.Width * 3
        ptr = bmpData.Scan0

        For i As Integer = 1 To ThreadCount

            ' Takes out a finished worker for reuse; otherwise mxc stays unfinished or Nothing and
            ' a new worker is made.
            For Each mxc In Me.colRedEyes
                If mxc.Finished Then
                    Me.colRedEyes.Remove(mxc)
                    Exit For
                End If
            Next

            If mxc Is Nothing OrElse Not mxc.Finished Then
                mxc = New clsRemoveRedEyes
            End If

            If ThreadCount > 1 Then
                ' Bands come from integer division, and the last band always ends at Height.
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
                OffsetLast = ScanLinesLast * Width * 3 + LineOffs * ScanLinesLast
            End If

            With mxc
                .Finished = False
                .ar = Me.ar
                .Width = b.Width
                .ptr = ptr
                .threadHeightStart = ScanLinesLast
                .threadHeightEnd = ThreadScanLines
                .Offset = OffsetLast
                .LineOffs = LineOffs
                .Radius = radius
                .Center = center
                .ThreshHold = ThreshHold
            End With

            Me.colRedEyes.Add(mxc)
            ThreadPool.QueueUserWorkItem(AddressOf mxc.RedEyesStart, arEvts)
        Next i

        ' Spins with Sleep(0) so that the bits stay locked until each worker has stopped writing.
        Do
            If Me.Finished Then Exit Do
            Thread.Sleep(0)
        Loop
        arEvts.Dispose()
        b.UnlockBits(bmpData)
        Return True
    End Function
    Public ReadOnly Property colRedEyes As Collection(Of clsRemoveRedEyes)
        Get
            Return _colRedEyes
        End Get
    End Property
End Class
