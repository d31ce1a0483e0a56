''' <summary>
''' Made-up pictures and folders for the tests, and a way to act on a modal window.
''' </summary>
Public Module TestData
    Public Function TmpDir() As String
        Dim d = Path.Combine(Path.GetTempPath, "t004-" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Public Function Plain(w As Integer, h As Integer, c As Color) As Bitmap
        Dim b As New Bitmap(w, h, Imaging.PixelFormat.Format24bppRgb)
        Using g = Graphics.FromImage(b) : g.Clear(c) : End Using
        Return b
    End Function

    ''' <summary>
    ''' A JPEG with an EXIF block: Make "Cam" and Orientation 6.
    ''' </summary>
    Public Function ExifJpeg(f As String) As String
        Dim ms As New MemoryStream
        Plain(40, 30, Color.Blue).Save(ms, Imaging.ImageFormat.Jpeg)
        Dim jpg = ms.ToArray
        Dim app1 As New List(Of Byte)({&HFF, &HE1, 0, 0, &H45, &H78, &H69, &H66, 0, 0,
            &H49, &H49, &H2A, 0, 8, 0, 0, 0, 2, 0,
            &HF, 1, 2, 0, 4, 0, 0, 0, &H43, &H61, &H6D, 0,
            &H12, 1, 3, 0, 1, 0, 0, 0, 6, 0, 0, 0, 0, 0, 0, 0})
        app1(3) = CByte(app1.Count - 2)
        Dim all As New List(Of Byte)({jpg(0), jpg(1)})
        all.AddRange(app1)
        all.AddRange(jpg.Skip(2))
        File.WriteAllBytes(f, all.ToArray)
        Return f
    End Function

    ''' <summary>
    ''' Runs act on the window of type T once a modal call has shown it, then closes it.
    ''' </summary>
    Public Function WhenShown(Of T As Form)(act As Action(Of T)) As Func(Of Exception)
        Dim err As Exception = Nothing
        Dim tm As New Timer With {.Interval = 200}
        AddHandler tm.Tick, Sub()
                                Dim f = Application.OpenForms.OfType(Of T).FirstOrDefault
                                If f Is Nothing OrElse Not f.Visible Then Exit Sub
                                tm.Stop()
                                Try
                                    act(f)
                                Catch ex As Exception
                                    err = ex
                                End Try
                                If f.Visible AndAlso f.Modal Then f.Close()
                            End Sub
        tm.Start()
        Return Function() err
    End Function
End Module
