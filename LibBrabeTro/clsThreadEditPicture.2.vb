' Adjusts the brightness, contrast or gamma of a Bitmap by building one 256-entry byte lookup
' table and then applying it to horizontal bands of rows in parallel. Each public Start method
' fills the table and calls Start, which locks the bitmap as 24 bits per pixel and gives each
' clsEditPictureBase worker the shared table, the scan pointer, its row range and its starting
' byte offset. Start queues the workers on the thread pool and spins until every worker in colEdit
' reports Finished, then unlocks the bitmap. Workers left finished by an earlier call are reused.
Imports System.Drawing

Public Class clsThreadEditPicture
    Private _colEdit As New Collections.ObjectModel.Collection(Of clsEditPictureBase)
    Public ar(255) As Byte

    Sub CalculateValuesB(ByVal Value As Integer)
        For i As Integer = 0 To 255
            ' Shifts each level by Value and clamps it to 0..255; with Value 40, level 230 gives
            ' 270, which is stored as 255.
            ar(i) = Math.Max(CInt(0), CInt(Math.Min(CInt(255), CInt(i + Value))))
        Next
    End Sub

    Sub CalculateValuesC(ByVal fac As Double)
        Dim value As Integer = 0
        For x As Integer = 0 To 255
            ' Scales the distance from mid-grey 128 by fac; with fac 1.5, level 200 gives
            ' 72*1.5+128 = 236, and level 20 gives -34, which is clamped to 0.
            value = Math.Round((x - 128) * fac) + 128
            ar(x) = Math.Max(0, Math.Min(255, value))
        Next
    End Sub

    Sub CalculateValuesG(ByVal Value As Double)
        Dim rgb As Integer
        For x As Integer = 0 To 255
            ' Gamma curve: with Value 2, level 64 gives 255*sqrt(0.251)+0.5 ≈ 128.3, stored as
            ' 128, so a Value above 1 brightens the midtones.
            rgb = Math.Min(255, CInt(255 * (x / 255) ^ (1 / Value) + 0.5))
            ar(x) = CByte(rgb)
        Next
    End Sub

    Public ReadOnly Property Finished() As Boolean
        Get
            ' An empty collection counts as finished.
            For Each tmpe As clsEditPictureBase In colEdit
                If Not tmpe.Finished Then Return False
            Next
            Return True
        End Get
    End Property

    Public Function StartBrightness(ByVal ThreadCount As Integer, ByVal b As Bitmap, ByVal value As Integer) As Boolean
        CalculateValuesB(value)
        Return Start(ThreadCount, b)
    End Function

    Public Function StartContrast(ByVal ThreadCount As Integer, ByVal b As Bitmap, ByVal fac As Double) As Boolean
        CalculateValuesC(fac)
        Return Start(ThreadCount, b)
    End Function

    Public Function StartGamma(ByVal ThreadCount As Integer, ByVal b As Bitmap, ByVal value As Double) As Boolean
        CalculateValuesG(value)
        Return Start(ThreadCount, b)
    End Function

    Private Function Start(ByVal ThreadCount As Integer, ByVal b As Bitmap) As Boolean
        Dim e As New System.Threading.AutoResetEvent(False)
        Dim tmpe As clsEditPictureBase = Nothing
        Dim SrcData As System.Drawing.Imaging.BitmapData
        Dim offsetAdd As Integer

        Dim width As Integer = b.Width
        Dim height As Integer = b.Height

        ' Locking as Format24bppRgb makes every pixel three bytes, whatever the source format.
        SrcData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        ' Padding bytes at the end of each row; a width of 10 gives 30 data bytes, so a stride of
        ' 32 leaves 2.
        offsetAdd = SrcData.Stride - (b.Width * 3)

        Dim myScan0 As IntPtr = SrcData.Scan0

        For i As Integer = 1 To ThreadCount
            ' Takes out one finished worker so it can be re-added below; Exit For stops the
            ' enumeration right after the collection is changed.
            For Each tmpe In colEdit
                If tmpe.Finished Then
                    colEdit.Remove(tmpe)
                    Exit For
                End If
            Next

            If tmpe Is Nothing OrElse Not tmpe.Finished Then
                tmpe = New clsEditPictureBase
            End If

            Dim value, threadHeightStart, threadHeightEnd As Integer
            If ThreadCount > 1 Then
                ' Rows are split evenly and the last band takes the rest; a height of 100 with 3
                ' threads gives bands 0-33, 33-66 and 66-100.
                value = height \ ThreadCount
                threadHeightStart = (i - 1) * value
                If i = ThreadCount Then
                    threadHeightEnd = height
                Else
                    threadHeightEnd = i * value
                End If
            Else
                threadHeightStart = 0
                threadHeightEnd = height
            End If

            Dim offset As Integer = 0
            ' Start row times the stride, since each row is width*3 data bytes plus offsetAdd
            ' padding bytes.
            If i > 1 Then offset = threadHeightStart * width * 3 + offsetAdd * threadHeightStart

            With tmpe
                .Finished = False
                ' Every worker shares this same array, so the table must stay unchanged until all
                ' of them finish.
                .ar = ar
                .Width = b.Width
                .ptr = myScan0
                .threadHeightStart = threadHeightStart
                .threadHeightEnd = threadHeightEnd
                .Offset = offset
                .LineOffs = offsetAdd

                colEdit.Add(tmpe)
                System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf .EditPictureStart), e)
            End With
        Next

        ' Waits by polling Finished rather than the event; the bits must stay locked while workers
        ' still write through the pointer.
        Do
            If Finished Then Exit Do
            System.Threading.Thread.Sleep(0)
        Loop

        b.UnlockBits(SrcData)
        Return True
    End Function

    Public ReadOnly Property colEdit() As Collections.ObjectModel.Collection(Of clsEditPictureBase)
        Get
            Return _colEdit
        End Get
    End Property

End Class
