' Builds a brightness, contrast or gamma lookup table, then splits a bitmap's rows into bands and
' runs one clsEditPictureBase per band on its own thread over the same locked pixel buffer. Start
' locks the bitmap as 24bpp and computes each band's rows and start byte. It reuses a finished
' worker from colEdit or makes a new one, fills in the table and geometry, and starts its thread.
' It then spins until every worker in colEdit reports Finished before unlocking the bitmap. The
' Start functions fill ar before calling Start.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Threading

Public Class clsThreadEditPicture


    Private _colEdit As New Collection(Of clsEditPictureBase)

    Public ReadOnly Property colEdit() As Collection(Of clsEditPictureBase)
        Get
            Return _colEdit
        End Get
    End Property
    Public ar(255) As Byte

    '== berechnet die Werte für die Helligkeit
    Public Sub CalculateValuesB(ByVal Value As Integer)
        For x As Integer = 0 To 255
            ' E.g. Value 40 maps 230 to 270, which is clamped to 255; negative values clamp at 0.
            ar(x) = CByte(Math.Max(0, Math.Min(255, x + Value)))
        Next
    End Sub
    '== berechnet die Werte fü den Kontrast
    Public Sub CalculateValuesC(ByVal fac As Double)
        Dim temp As Integer
        For x As Integer = 0 To 255
            ' Spreads values away from 128: fac 1.5 maps 200 to 236, and maps 20 to -34, which is
            ' clamped to 0.
            temp = CInt(Math.Round((x - 128) * fac) + 128)
            ar(x) = CByte(Math.Max(0, Math.Min(255, temp)))
        Next
    End Sub

    '== berechnet die Werte fü den Gamma
    Public Sub CalculateValuesG(ByVal Value As Double)
        Dim temp As Integer
        For x As Integer = 0 To 255
            ' E.g. Value 2 maps 64 to CInt(255 * 0.501 + 0.5) = 128; the Min caps the top end.
            temp = Math.Min(255, CInt(255 * (x / 255) ^ (1 / Value) + 0.5))
            ar(x) = CByte(temp)
        Next
    End Sub

    Public ReadOnly Property Finished() As Boolean
        Get
            ' An empty collection counts as finished.
            For Each x In colEdit
                If x.Finished = False Then Return False
            Next
            Return True
        End Get
    End Property
    Public Function StartBrightness(ByVal ThreadCount As Integer, ByVal b As Bitmap, ByVal value As Integer) As Boolean
        '== berehcne die Werte
        CalculateValuesB(value)
        Return Start(ThreadCount, b)
    End Function
    Public Function StartContrast(ByVal ThreadCount As Integer, ByVal b As Bitmap, ByVal fac As Double) As Boolean
        '== berehcne die Werte
        CalculateValuesC(fac)
        Return Start(ThreadCount, b)
    End Function
    Public Function StartGamma(ByVal ThreadCount As Integer, ByVal b As Bitmap, ByVal value As Double) As Boolean
        '== berehcne die Werte
        CalculateValuesG(value)
        Return Start(ThreadCount, b)
    End Function

    Private Function Start(ByVal ThreadCount As Integer, ByVal b As Bitmap) As Boolean
        Dim WaitEvent As New AutoResetEvent(False)
        Dim ed As clsEditPictureBase = Nothing
        Dim LockPic As System.Drawing.Imaging.BitmapData
        Dim BildH As Integer = b.Height
        Dim BildB As Integer = b.Width
        ' Each pixel is 3 bytes; since the same table is applied to every channel, their order
        ' does not matter.
        LockPic = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format24bppRgb)
        '== ermittle die Differenz (bei 24bit wird auf 32 ergänzt)
        Dim diff As Integer = LockPic.Stride - (b.Width * 3)
        Dim anfang As Integer
        Dim ptr As IntPtr = LockPic.Scan0
        For I As Integer = 1 To ThreadCount
            '== ermittel das erste freie oder ein neues ClsEditpicture-objekt
            For Each ed In colEdit
                If ed.Finished = True Then
                    colEdit.Remove(ed)
                    Exit For
                End If
            Next
            If ed Is Nothing OrElse ed.Finished = False Then ed = New clsEditPictureBase

            Dim HeightPerThread As Integer
            Dim ThreadStart As Integer
            Dim ThreadEnd As Integer

            If ThreadCount > 1 Then
                ' E.g. height 100 with 3 threads gives bands 0-33, 33-66 and 66-100, the last band
                ' taking the remainder rows.
                HeightPerThread = BildH \ ThreadCount
                ThreadStart = (I - 1) * HeightPerThread
                If I = ThreadCount Then
                    ThreadEnd = BildH
                Else
                    ThreadEnd = I * HeightPerThread
                End If
            Else
                ThreadStart = 0
                ThreadEnd = BildH
            End If

            anfang = 0
            ' The start byte is ThreadStart rows of Stride bytes each (BildB * 3 + diff); e.g. row
            ' 33 with a stride of 16 starts at byte 528.
            If I > 1 Then
                anfang = (ThreadStart * BildB * 3) + (diff * ThreadStart)
            End If
            '== Starte einen Thread
            With ed
                ' Marked unfinished before it is added, so the Finished poll below cannot see a
                ' reused worker as done.
                .Finished = False
                ' Every worker gets a reference to this same table array, not a copy.
                .ar = Me.ar
                .Width = b.Width
                .ptr = ptr
                .threadHeightStart = ThreadStart
                .threadHeightEnd = ThreadEnd
                .Offset = anfang
                .LineOffs = diff


                colEdit.Add(ed)

                ' A thread of its own, not the thread pool: watcher events can keep every pool thread
                ' waiting on the UI thread, which waits below for the workers.
                Call New Thread(AddressOf .EditPictureStart).Start(WaitEvent)
            End With


        Next

        ' Waits by yielding until every worker in colEdit reports Finished; the AutoResetEvent is
        ' not waited on here.
        While Not Finished
            System.Threading.Thread.Sleep(0)
        End While
        ' Unlock only after all workers stop, as they write through ptr into the locked memory.
        b.UnlockBits(LockPic)
        Return True

    End Function
End Class
