' Each worker handles one band of rows, and for pixels inside the circle whose red exceeds
' ThreshHold times the mean of blue and green, it replaces red with that mean. Start fills a table
' of byte averages, locks the bitmap, hands each clsRemoveRedEyes worker its band plus the circle
' and threshold, and starts a thread per worker. It then spins until every worker is finished,
' because workers write through the locked pointer, and unlocks the bitmap last.
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Removes red eyes inside a circle on a 24bpp bitmap, splitting rows among worker threads.
''' </summary>
Public Class clsThreadRedEyes
    Private _colRedEyes As New ObjectModel.Collection(Of clsRemoveRedEyes)
    ''' <summary>
    ''' ar(a, b) holds (a + b) \ 2, the mean of two bytes rounded down. For example, ar(40, 61) is
    ''' 50.
    ''' </summary>
    Public ar(255, 255) As Byte
    Public Sub CalculateValues()
        Dim myByte As Integer
        For x As Integer = 0 To 255
            For i As Integer = 0 To 255
                myByte = (x + i) \ 2
                ar(i, x) = CByte(myByte)
            Next
        Next
    End Sub
    ''' <summary>
    ''' True when no worker in colRedEyes is unfinished, and therefore also True for an empty
    ''' collection.
    ''' </summary>
    Public ReadOnly Property Finished() As Boolean
        Get
            For Each c As clsRemoveRedEyes In Me.colRedEyes
                If Not c.Finished Then Return False
            Next
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Returns True once every worker is done. ThreshHold is the factor by which red must exceed
    ''' the mean of blue and green.
    ''' </summary>
    Public Function Start(ByVal ThreadCount As Integer, _
                          ByVal b As Bitmap, _
                          ByVal center As Point, _
                          ByVal radius As Integer, _
                          Optional ByVal ThreshHold As Double = 1.5) As Boolean
        Dim manual As New AutoResetEvent(False)
        Dim bmd As BitmapData
        Dim clsRemoveRedEyes As clsRemoveRedEyes = Nothing
        Dim Height As Integer = b.Height, Width As Integer = b.Width
        Dim Ptr As IntPtr
        Dim LineOffs As Integer
        CalculateValues()
        bmd = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
        LineOffs = bmd.Stride - b.Width * 3
        Ptr = bmd.Scan0
        For i As Integer = 1 To ThreadCount
            ' Drops at most one finished worker per pass, and then reuses the previous worker only
            ' if it has already finished.
            For Each re As clsRemoveRedEyes In colRedEyes
                If re.Finished Then
                    colRedEyes.Remove(re)
                    Exit For
                End If
            Next
            If clsRemoveRedEyes Is Nothing OrElse Not clsRemoveRedEyes.Finished Then
                clsRemoveRedEyes = New clsRemoveRedEyes
            End If
            Dim BMheighttmp As Integer
            Dim threadHeightStart As Integer
            Dim threadHeightEnd As Integer
            If ThreadCount > 1 Then
                ' The last band absorbs the rows left over by the integer division, for example
                ' 66-99 when Height is 100 and there are 3 threads.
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
            With clsRemoveRedEyes
                ' Cleared before the thread starts, so the wait loop cannot treat this worker as
                ' done early.
                .Finished = False
                .ar = Me.ar
                .Width = b.Width
                .ptr = Ptr
                .threadHeightStart = threadHeightStart
                .threadHeightEnd = threadHeightEnd
                .Offset = Offset
                .LineOffs = LineOffs
                .Radius = radius
                .Center = center
                .ThreshHold = ThreshHold
            End With
            colRedEyes.Add(clsRemoveRedEyes)
            ' A thread of its own, not the thread pool: watcher events can keep every pool thread
            ' waiting on the UI thread, which waits below for the workers.
            Call New Thread(AddressOf clsRemoveRedEyes.RedEyesStart).Start(manual)
        Next
        Do
            If Finished Then Exit Do
            ' Sleep(0) only yields the time slice, so this loop spins on the calling thread.
            ' UnlockBits has to wait for it.
            Threading.Thread.Sleep(0)
        Loop
        b.UnlockBits(bmd)
        manual.Close()
        Return True
    End Function
    Public ReadOnly Property colRedEyes() As ObjectModel.Collection(Of clsRemoveRedEyes)
        Get
            Return _colRedEyes
        End Get
    End Property
    Public Class clsRemoveRedEyes
        Public ar(255, 255) As Byte
        Public ptr As IntPtr
        Public threadHeightStart As Integer
        Public threadHeightEnd As Integer
        Public Width As Integer
        Public LineOffs As Integer
        Public Offset As Integer
        Public Center As Point
        Public Radius As Integer
        Public ThreshHold As Double
        Private _finished As Boolean
        Public Property Finished() As Boolean
            Get
                Return _finished
            End Get
            Set(ByVal Value As Boolean)
                _finished = Value
            End Set
        End Property
        ''' <summary>
        ''' stateInfo must be an AutoResetEvent. Finished becomes True only after the band is fully
        ''' processed.
        ''' </summary>
        Public Sub RedEyesStart(ByVal stateInfo As Object)
            RedEyes()
            CType(stateInfo, AutoResetEvent).Set()
            _finished = True
        End Sub
        ''' <summary>
        ''' Offset advances for every pixel, inside the circle or not, so it stays aligned with x
        ''' and y. It starts at the band's first byte.
        ''' </summary>
        Public Sub RedEyes()
            Dim red, green, blue As Byte
            Dim ratio As Double
            Dim x, y, y1, y2 As Integer
            For y = threadHeightStart To threadHeightEnd - 1
                For x = 0 To Width - 1
                    ' For a column inside the circle's x range, the half-height is sqrt(Radius² −
                    ' dx²), rounded to an Integer. With Radius 5 and dx 3 it is 4, so rows
                    ' Center.Y−4 to Center.Y+4 qualify.
                    If x >= Center.X - Radius AndAlso x <= Center.X + Radius Then
                        y1 = Math.Sqrt((Radius ^ 2) - (x - Center.X) ^ 2)
                        y2 = Center.Y - y1
                        y1 = Center.Y + y1
                        If y >= y2 AndAlso y <= y1 Then
                            ' Format24bppRgb stores blue, green, red. The variable named red
                            ' therefore holds the blue byte and blue holds the red byte, and the
                            ' write to Offset + 2 changes the red channel.
                            red = Marshal.ReadByte(ptr, Offset)
                            green = Marshal.ReadByte(ptr, Offset + 1)
                            blue = Marshal.ReadByte(ptr, Offset + 2)

                            ' With bytes 40, 60 and 150, the ratio is 150/50 = 3, above 1.5, so
                            ' red becomes ar(40, 60) = 50. If the other two bytes are both 0,
                            ' Double division gives infinity (red is replaced by 0), or NaN for a
                            ' black pixel, which is kept.
                            ratio = blue / ((CDbl(green) + CDbl(red)) / 2)
                            If ratio > ThreshHold Then
                                Marshal.WriteByte(ptr, Offset + 2, ar(red, green))
                            End If
                        End If
                    End If
                    Offset += 3
                Next
                Offset = Offset + LineOffs
            Next
        End Sub
    End Class
End Class
