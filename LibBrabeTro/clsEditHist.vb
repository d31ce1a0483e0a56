' Changes a bitmap's pixels in place through per-channel lookup tables, with the rows divided
' among worker threads. Start stores the HistCorr limits and calls CalculateValues to fill the six
' tables. It then locks the bitmap as 24bpp, gives each clsEditHist worker the shared tables, the
' scan pointer and a band of rows, and starts one thread per worker. Workers write straight
' through the locked pointer, so Start polls Finished until every worker reports done, and only
' then unlocks the bitmap.
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Applies a levels correction to a 24bpp bitmap. Rows are split into strips and each strip runs as
''' a worker thread of its own. Every channel uses two 256-entry lookup tables: High first, then Low.
''' </summary>
Public Class clsThreadEditHist
    ''' <summary>
    ''' Holds workers of this and earlier Start calls. Finished checks all of them, and a finished
    ''' one may be removed or reused on the next call.
    ''' </summary>
    Private _colEditHist As New ObjectModel.Collection(Of clsEditHist)
    ''' <summary>
    ''' Indexed by the old channel byte. CalculateValues overwrites these arrays, and every worker
    ''' receives references to these same arrays, not copies.
    ''' </summary>
    Public arHighRed(255) As Byte
    Public arLowRed(255) As Byte
    Public arHighGreen(255) As Byte
    Public arLowGreen(255) As Byte
    Public arHighBlue(255) As Byte
    Public arLowBlue(255) As Byte
    ''' <summary>
    ''' These are the limits from the last Start call. CalculateValues reads them, so they must be
    ''' assigned before it runs.
    ''' </summary>
    Public HCorr As HistCorr
    Public Sub CalculateValues()
        Dim dblMulHighvalueRed As Double
        Dim dblMulHighValueGreen As Double
        Dim dblMulHighValueBlue As Double

        Dim dblMulLowvalueRed As Double
        Dim dblMulLowValueGreen As Double
        Dim dblMulLowValueBlue As Double

        Dim dblMulHighvalue As Double
        Dim dblMulLowValue As Double
        ' In grey mode one pair of factors serves all three channels; otherwise each channel uses
        ' its own limits.
        If HCorr.blnGrey Then
            If HCorr.LowValue <> 255 Then
                ' The Low curve maps LowValue..255 onto 0..255 as (i-256)*255/(255-LowValue)+256.
                ' With LowValue 55: 55 gives -0.275, which clamps to 0; 56 gives 1; 255 gives
                ' 254.725, which rounds to 255. A LowValue of 255 would divide by zero, so a
                ' factor of 1 makes the table the identity.
                dblMulLowValue = -255.0 / (HCorr.LowValue - 255)
            Else
                dblMulLowValue = 1
            End If
            If HCorr.HighValue <> 0 Then
                ' The High curve stretches 0..HighValue onto 0..255. With HighValue 200 the factor
                ' is 1.275, so 100 becomes 127.5, which CInt rounds to 128, and 200 or more clamps
                ' to 255. HighValue 0 would divide by zero, so a factor of 1 gives the identity.
                dblMulHighvalue = 255.0 / HCorr.HighValue
            Else
                dblMulHighvalue = 1
            End If
        Else
            If HCorr.LowValueRed <> 255 Then
                dblMulLowvalueRed = -255.0 / (HCorr.LowValueRed - 255)
            Else
                dblMulLowvalueRed = 1
            End If
            If HCorr.HighValueRed <> 0 Then
                dblMulHighvalueRed = 255.0 / HCorr.HighValueRed
            Else
                dblMulHighvalueRed = 1
            End If

            If HCorr.LowValueGreen <> 255 Then
                dblMulLowValueGreen = -255.0 / (HCorr.LowValueGreen - 255)
            Else
                dblMulLowValueGreen = 1
            End If
            If HCorr.HighValueGreen <> 0 Then
                dblMulHighValueGreen = 255.0 / HCorr.HighValueGreen
            Else
                dblMulHighValueGreen = 1
            End If

            If HCorr.LowValueBlue <> 255 Then
                dblMulLowValueBlue = -255.0 / (HCorr.LowValueBlue - 255)
            Else
                dblMulLowValueBlue = 1
            End If
            If HCorr.HighValueBlue <> 0 Then
                dblMulHighValueBlue = 255.0 / HCorr.HighValueBlue
            Else
                dblMulHighValueBlue = 1
            End If
        End If
        Dim myByte As Integer
        For i As Integer = 0 To 255
            If HCorr.blnGrey Then
                ' The value is clamped to 0..255 first because CByte throws an OverflowException
                ' outside that range.
                myByte = Math.Max(0, Math.Min(255, CInt(i * dblMulHighvalue)))
                arHighRed(i) = CByte(myByte)
                arHighGreen(i) = CByte(myByte)
                arHighBlue(i) = CByte(myByte)
                myByte = Math.Max(0, Math.Min(255, CInt((i - 256) * dblMulLowValue + 256)))
                arLowRed(i) = CByte(myByte)
                arLowGreen(i) = CByte(myByte)
                arLowBlue(i) = CByte(myByte)
            Else
                myByte = Math.Max(0, Math.Min(255, CInt(i * dblMulHighvalueRed)))
                arHighRed(i) = CByte(myByte)
                myByte = Math.Max(0, Math.Min(255, CInt((i - 256) * dblMulLowvalueRed + 256)))
                arLowRed(i) = CByte(myByte)

                myByte = Math.Max(0, Math.Min(255, CInt(i * dblMulHighValueGreen)))
                arHighGreen(i) = CByte(myByte)
                myByte = Math.Max(0, Math.Min(255, CInt((i - 256) * dblMulLowValueGreen + 256)))
                arLowGreen(i) = CByte(myByte)

                myByte = Math.Max(0, Math.Min(255, CInt(i * dblMulHighValueBlue)))
                arHighBlue(i) = CByte(myByte)
                myByte = Math.Max(0, Math.Min(255, CInt((i - 256) * dblMulLowValueBlue + 256)))
                arLowBlue(i) = CByte(myByte)
            End If

        Next i
    End Sub
    ''' <summary>
    ''' True when every worker in colEditHist has finished, and also True when the collection is
    ''' empty.
    ''' </summary>
    Public ReadOnly Property Finished() As Boolean
        Get
            For Each c As clsEditHist In Me.colEditHist
                If Not c.Finished Then Return False
            Next
            Return True
        End Get
    End Property
    Public Sub Start(ByVal ThreadCount As Integer, _
                     ByVal HCorr As HistCorr, _
                     ByRef b As Bitmap)
        Dim manual As New AutoResetEvent(False)
        Dim bmd As BitmapData
        Dim clsEditHist As clsEditHist = Nothing
        Dim Height As Integer = b.Height, Width As Integer = b.Width
        Dim Ptr As IntPtr
        Dim LineOffs As Integer
        Me.HCorr = HCorr
        ' The grey limits count only when blnGrey is set, but the per-channel limits are tested in
        ' either mode. Any limit away from 0 or 255 therefore triggers the work, while all limits
        ' at 0 and 255 leave the bitmap untouched.
        If ((Me.HCorr.blnGrey AndAlso _
            (Me.HCorr.HighValue < 255 OrElse _
             Me.HCorr.LowValue > 0)) OrElse _
            Me.HCorr.LowValueBlue > 0 OrElse _
            Me.HCorr.HighValueBlue < 255 OrElse _
            Me.HCorr.LowValueGreen > 0 OrElse _
            Me.HCorr.HighValueGreen < 255 OrElse _
            Me.HCorr.LowValueRed > 0 OrElse _
            Me.HCorr.HighValueRed < 255) Then
            CalculateValues()
            ' Locking as Format24bppRgb gives three bytes per pixel in blue, green, red order,
            ' whatever the source format.
            bmd = b.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Ptr = bmd.Scan0
            ' Counts the padding bytes at the end of each row. For example, width 1001 needs 3003
            ' bytes, and a Stride of 3004 gives LineOffs 1.
            LineOffs = bmd.Stride - Width * 3
            For i As Integer = 1 To ThreadCount
                ' Removes at most one finished worker per pass, so the collection does not keep
                ' growing across calls. Exit For also leaves the enumeration right after the
                ' removal.
                For Each re As clsEditHist In colEditHist
                    If re.Finished Then
                        colEditHist.Remove(re)
                        Exit For
                    End If
                Next
                ' A new worker is created unless the previous one has already finished, in which
                ' case that object is used again for this band.
                If clsEditHist Is Nothing OrElse Not clsEditHist.Finished Then
                    clsEditHist = New clsEditHist
                End If
                Dim BMheighttmp As Integer
                Dim threadHeightStart As Integer
                Dim threadHeightEnd As Integer
                ' Height 100 with 3 threads gives 33 rows per band: rows 0-32 and 33-65, and the
                ' last band also takes the remainder, 66-99. If ThreadCount exceeds Height, each
                ' band but the last is empty.
                If ThreadCount > 1 Then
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
                    ' The byte offset of the band's first row is start × (Width×3 + LineOffs),
                    ' which equals start × Stride. The first band always starts at 0.
                    Offset = threadHeightStart * Width * 3 + LineOffs * threadHeightStart
                End If
                With clsEditHist
                    ' Cleared before the thread starts, so the polling loop below cannot count
                    ' this worker as done before it has run.
                    .Finished = False
                    .arHighBlue = arHighBlue
                    .arHighGreen = arHighGreen
                    .arHighRed = arHighRed
                    .arLowBlue = arLowBlue
                    .arLowGreen = arLowGreen
                    .arLowRed = arLowRed
                    .Width = b.Width
                    .ptr = Ptr
                    .threadHeightStart = threadHeightStart
                    .threadHeightEnd = threadHeightEnd
                    .Offset = Offset
                    .LineOffs = LineOffs
                End With
                colEditHist.Add(clsEditHist)
                ' Each worker sets the event, but completion is detected by polling Finished.
                ' A thread of its own, not the thread pool: watcher events can keep every pool thread
                ' waiting on the UI thread, which waits below for the workers.
                Call New Thread(AddressOf clsEditHist.EditHistStart).Start(manual)
            Next
            ' Must end before UnlockBits, because until then workers are still writing through Ptr
            ' into the locked bits.
            Do
                If Finished Then Exit Do
                Threading.Thread.Sleep(50)
            Loop
            b.UnlockBits(bmd)
        End If
        ' Each worker calls Set before marking itself finished, so every Set has happened before
        ' the event is closed.
        manual.Close()
    End Sub
    Public ReadOnly Property colEditHist() As ObjectModel.Collection(Of clsEditHist)
        Get
            Return _colEditHist
        End Get
    End Property
    ''' <summary>
    ''' Processes one band of rows. All its fields must be filled before EditHistStart runs on its
    ''' thread.
    ''' </summary>
    Public Class clsEditHist
        Private _finished As Boolean
        Public arHighRed() As Byte
        Public arLowRed() As Byte
        Public arHighGreen() As Byte
        Public arLowGreen() As Byte
        Public arHighBlue() As Byte
        Public arLowBlue() As Byte
        Public ptr As IntPtr
        Public threadHeightStart As Integer
        Public threadHeightEnd As Integer
        Public Width As Integer
        Public LineOffs As Integer
        Public Offset As Integer
        Property Finished() As Boolean
            Get
                Return _finished
            End Get
            Set(ByVal Value As Boolean)
                _finished = Value
            End Set
        End Property
        ''' <summary>
        ''' Thread entry point. stateInfo must be an AutoResetEvent, and Finished turns True only
        ''' after the whole band has been written.
        ''' </summary>
        Public Sub EditHistStart(ByVal stateInfo As Object)
            EditHist()
            CType(stateInfo, AutoResetEvent).Set()
            _finished = True
        End Sub
        ''' <summary>
        ''' Offset must start at the band's first byte. It moves 3 bytes per pixel and skips
        ''' LineOffs padding after each row, so afterwards it points just past the band.
        ''' </summary>
        Public Sub EditHist()
            Dim red, green, blue As Byte
            For ry As Integer = threadHeightStart To threadHeightEnd - 1
                For rx As Integer = 0 To Width - 1
                    ' In a 24bpp pixel, byte 0 is blue, byte 1 green and byte 2 red.
                    blue = Marshal.ReadByte(ptr, Offset)
                    green = Marshal.ReadByte(ptr, Offset + 1)
                    red = Marshal.ReadByte(ptr, Offset + 2)

                    Marshal.WriteByte(ptr, Offset, arLowBlue(arHighBlue(blue)))
                    Marshal.WriteByte(ptr, Offset + 1, arLowGreen(arHighGreen(green)))
                    Marshal.WriteByte(ptr, Offset + 2, arLowRed(arHighRed(red)))

                    Offset += 3
                Next
                Offset = Offset + LineOffs
            Next
        End Sub
    End Class
End Class
