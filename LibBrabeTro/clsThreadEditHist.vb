' Stretches each colour channel between a low bound and a high bound taken from HistCorr, using
' either one pair for all channels (blnGrey) or a pair per channel. Start stores the settings in
' HCorr, which CalculateValues reads, then builds six 256-entry tables, locks the bitmap as 24bpp
' and queues one clsEditHist per row band on the thread pool. Each worker passes every byte
' through its channel's High table and then its Low table. Start polls Finished every 50 ms and
' unlocks the bits once all workers are done; when no bound is narrowed, the bitmap is left
' untouched.
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class clsThreadEditHist
    Public Class clsEditHist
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
        ''' Start sets these to references to the parent's tables, so every worker reads the same
        ''' arrays.
        ''' </summary>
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

        ''' <summary>
        ''' Start waits on Finished, not on the event, so setting this flag is what lets Start
        ''' return.
        ''' </summary>
        Public Sub EditHistStart(ByVal stateInfo As Object)
            EditHist()
            CType(stateInfo, AutoResetEvent).Set()
            _finished = True
        End Sub
        Public Sub EditHist()
            Dim b, g, r As Byte
            For j = threadHeightStart To threadHeightEnd - 1
                For i = 0 To Width - 1
                    b = Marshal.ReadByte(ptr, Offset)
                    g = Marshal.ReadByte(ptr, Offset + 1)
                    r = Marshal.ReadByte(ptr, Offset + 2)

                    ' High is applied first, then Low: with HighValue 200 and LowValue 55, a byte
                    ' of 100 becomes 128 and then 93.
                    Marshal.WriteByte(ptr, Offset, arLowBlue(arHighBlue(b)))
                    Marshal.WriteByte(ptr, Offset + 1, arLowGreen(arHighGreen(g)))
                    Marshal.WriteByte(ptr, Offset + 2, arLowRed(arHighRed(r)))
                    Offset += 3
                Next
                Offset += LineOffs
            Next
        End Sub
    End Class
    Public arHighRed(255) As Byte
    Public arLowRed(255) As Byte
    Public arHighGreen(255) As Byte
    Public arLowGreen(255) As Byte
    Public arHighBlue(255) As Byte
    Public arLowBlue(255) As Byte
    Public HCorr As HistCorr
    Private _colEditHist As Collection(Of clsEditHist)

    Public Sub New()
        _colEditHist = New Collection(Of clsEditHist)
    End Sub
    Public Sub CalculateValues()
        Dim tmpValueBlue, tmpValueGreen, tmpValueRed As Double
        Dim tmpValueBlue2, tmpValueGreen2, tmpValueRed2 As Double
        Dim tmpValue, tmpValue2 As Double

        ' A LowValue of 255 or a HighValue of 0 would divide by zero, so those cases get factor 1,
        ' which makes that table map each value to itself.
        If HCorr.blnGrey Then
            If HCorr.LowValue <> 255 Then
                ' Factor for the low table, 255 / (255 - LowValue): a LowValue of 55 gives 1.275.
                tmpValue = -255 / (HCorr.LowValue - 255)
            Else
                tmpValue = 1
            End If
            If HCorr.HighValue <> 0 Then
                tmpValue2 = 255 / HCorr.HighValue
            Else
                tmpValue2 = 1
            End If
        Else
            If HCorr.LowValueRed <> 255 Then
                tmpValueRed = -255 / (HCorr.LowValueRed - 255)
            Else
                tmpValueRed = 1
            End If
            If HCorr.HighValueRed <> 0 Then
                tmpValueRed2 = 255 / HCorr.HighValueRed
            Else
                tmpValueRed2 = 1
            End If
            If HCorr.LowValueGreen <> 255 Then
                tmpValueGreen = -255 / (HCorr.LowValueGreen - 255)
            Else
                tmpValueGreen = 1
            End If
            If HCorr.HighValueGreen <> 0 Then
                tmpValueGreen2 = 255 / HCorr.HighValueGreen
            Else
                tmpValueGreen2 = 1
            End If
            If HCorr.LowValueBlue <> 255 Then
                tmpValueBlue = -255 / (HCorr.LowValueBlue - 255)
            Else
                tmpValueBlue = 1
            End If
            If HCorr.HighValueBlue <> 0 Then
                tmpValueBlue2 = 255 / HCorr.HighValueBlue
            Else
                tmpValueBlue2 = 1
            End If
        End If

        ' The High table is i * 255 / HighValue, clamped; HighValue 200 maps 200 and above to 255
        ' and maps 100 to 128, since CInt rounds half to even. The Low table is (i - 256) * 255 /
        ' (255 - LowValue) + 256, clamped; LowValue 55 maps 55 and below to 0 and maps 255 to 255.
        For i As Integer = 0 To 255
            Dim tmp As Integer
            If HCorr.blnGrey Then
                tmp = Math.Max(0, Math.Min(255, CInt(i * tmpValue2)))
                arHighRed(i) = CByte(tmp)
                arHighGreen(i) = CByte(tmp)
                arHighBlue(i) = CByte(tmp)
                tmp = Math.Max(0, Math.Min(255, CInt(((i - 256) * tmpValue) + 256)))
                arLowRed(i) = CByte(tmp)
                arLowGreen(i) = CByte(tmp)
                arLowBlue(i) = CByte(tmp)
            Else
                tmp = Math.Max(0, Math.Min(255, CInt(i * tmpValueRed2)))
                arHighRed(i) = CByte(tmp)
                tmp = Math.Max(0, Math.Min(255, CInt(((i - 256) * tmpValueRed) + 256)))
                arLowRed(i) = CByte(tmp)
                tmp = Math.Max(0, Math.Min(255, CInt(i * tmpValueGreen2)))
                arHighGreen(i) = CByte(tmp)
                tmp = Math.Max(0, Math.Min(255, CInt(((i - 256) * tmpValueGreen) + 256)))
                arLowGreen(i) = CByte(tmp)
                tmp = Math.Max(0, Math.Min(255, CInt(i * tmpValueBlue2)))
                arHighBlue(i) = CByte(tmp)
                tmp = Math.Max(0, Math.Min(255, CInt(((i - 256) * tmpValueBlue) + 256)))
                arLowBlue(i) = CByte(tmp)
            End If
        Next
    End Sub
    Public ReadOnly Property Finished() As Boolean
        Get
            For Each teh As clsEditHist In Me.colEditHist
                If Not teh.Finished Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property
    Public Sub Start(ThreadCount As Integer, HCorr As HistCorr, ByRef b As Bitmap)
        Dim arEvts As New AutoResetEvent(False)
        Dim bmpData As BitmapData
        Dim mxc As clsEditHist = Nothing
        Dim threadHeight As Integer
        Dim Height As Integer = b.Height
        Dim ThreadScanLines As Integer
        Dim ScanLinesLast As Integer
        Dim ptr As IntPtr
        Dim OffsetLast As Integer
        Dim LineOffs As Integer
        Dim Width As Integer = b.Width
        Me.HCorr = HCorr

        ' Grey bounds count only when blnGrey is set, but per-channel bounds are checked in either
        ' mode; in grey mode CalculateValues still builds every table from the grey pair.
        If (HCorr.blnGrey AndAlso (HCorr.HighValue < 255 OrElse HCorr.LowValue > 0)) OrElse
                (HCorr.LowValueBlue > 0 OrElse HCorr.HighValueBlue < 255 OrElse
                HCorr.LowValueGreen > 0 OrElse HCorr.HighValueGreen < 255 OrElse
                HCorr.LowValueRed > 0 OrElse HCorr.HighValueRed < 255) Then

            CalculateValues()
            ' Locked as 24bpp so each pixel is three bytes; LineOffs is the padding left in each
            ' Stride after Width*3 bytes.
            bmpData = b.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            ptr = bmpData.Scan0
            LineOffs = bmpData.Stride - Width * 3

            For i As Integer = 1 To ThreadCount
                ' Takes out a finished worker for reuse; if none is found, mxc stays unfinished or
                ' Nothing and a new worker is created.
                For Each mxc In Me.colEditHist
                    If mxc.Finished Then
                        Me.colEditHist.Remove(mxc)
                        Exit For
                    End If
                Next

                If mxc Is Nothing OrElse Not mxc.Finished Then
                    mxc = New clsEditHist()
                End If

                If ThreadCount > 1 Then
                    ' Rows are split by integer division and the last band runs to Height: 10 rows
                    ' over 4 threads gives bands 0-2, 2-4, 4-6 and 6-10.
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
                    ' Start of the band in bytes: the rows before it times Stride (Width*3 +
                    ' LineOffs).
                    OffsetLast = ScanLinesLast * Width * 3 + LineOffs * ScanLinesLast
                End If

                With mxc
                    .Finished = False
                    .arHighBlue = Me.arHighBlue
                    .arHighGreen = Me.arHighGreen
                    .arHighRed = Me.arHighRed
                    .arLowBlue = Me.arLowBlue
                    .arLowGreen = Me.arLowGreen
                    .arLowRed = Me.arLowRed
                    .Width = b.Width
                    .ptr = ptr
                    .threadHeightStart = ScanLinesLast
                    .threadHeightEnd = ThreadScanLines
                    .Offset = OffsetLast
                    .LineOffs = LineOffs
                    Me.colEditHist.Add(mxc)
                    ' Each worker runs on the thread pool and gets the shared event as its state.
                    ThreadPool.QueueUserWorkItem(AddressOf .EditHistStart, arEvts)
                End With
            Next i

            Do
                If Me.Finished Then Exit Do
                ' Polls every 50 ms, so the bits are unlocked only after every worker has stopped
                ' writing through Scan0.
                Thread.Sleep(50)
            Loop
            ' Unlocking stays inside the branch because the bits are locked only there.
            b.UnlockBits(bmpData)
        End If
        arEvts.Dispose()
    End Sub
    Public ReadOnly Property colEditHist As Collection(Of clsEditHist)
        Get
            Return _colEditHist
        End Get
    End Property
End Class
