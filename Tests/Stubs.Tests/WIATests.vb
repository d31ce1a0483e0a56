' Copies and moves pictures from a camera whose files are read from the folder named by
' BRABETRO_WIA_CAMERA. The constructor builds that folder with two 8x6 JPEGs in a nested picture
' folder and sets the variable; Dispose clears the variable and deletes everything. Tests call
' TransferImages either with the camera path as device ID or with a connected device, then check
' the destination and what is left on the camera. Further tests cover the error raised when no
' device is present and the persistent connect-event registration.
Imports System.Runtime.InteropServices

''' <summary>clsWIA on the WIA stand-in: the camera is a folder named by BRABETRO_WIA_CAMERA.</summary>
Public Class WIATests
    Implements IDisposable

    Private ReadOnly root As String = Path.Combine(Path.GetTempPath, "wia-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly camera As String = Path.Combine(root, "camera")
    Private ReadOnly dest As String = Path.Combine(root, "dest")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(camera, "DCIM", "100CANON"))
        For Each name As String In {"IMG_0001", "IMG_0002"}
            Using bmp As New Bitmap(8, 6)
                bmp.Save(Path.Combine(camera, "DCIM", "100CANON", name & ".jpg"), Imaging.ImageFormat.Jpeg)
            End Using
        Next
        Environment.SetEnvironmentVariable("BRABETRO_WIA_CAMERA", camera)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("BRABETRO_WIA_CAMERA", Nothing)
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub TransferImages_ByDeviceID_CopiesPicturesAndNumbersExistingNames()
        Directory.CreateDirectory(dest)
        File.WriteAllText(Path.Combine(dest, "IMG_0001.jpg"), "older picture")
        ' The full camera path serves as the device ID, and False leaves the pictures on the
        ' camera.
        clsWIA.TransferImages(Path.GetFullPath(camera), dest, False)
        Assert.Equal("older picture", File.ReadAllText(Path.Combine(dest, "IMG_0001.jpg")))
        ' The existing IMG_0001.jpg keeps its content, so the camera's copy of it lands under
        ' another name, giving three files.
        Assert.Equal(3, Directory.GetFiles(dest).Length)
        Using img As Image = Image.FromFile(Path.Combine(dest, "IMG_0002.jpg"))
            Assert.Equal(8, img.Width)
        End Using
        ' Both originals are still on the camera after the copy.
        Assert.Equal(2, Directory.GetFiles(camera, "*.jpg", SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Public Sub TransferImages_FromDevice_WithDelete_MovesPictures()
        Dim device As WIA.Device = New WIA.DeviceManager().DeviceInfos(1).Connect()
        ' True deletes each picture from the camera after transfer, so the camera ends up empty.
        clsWIA.TransferImages(device, dest, True)
        Assert.Equal(2, Directory.GetFiles(dest, "IMG_000?.jpg").Length)
        Assert.Empty(Directory.GetFiles(camera, "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub TransferImages_NoDevice_ThrowsNoDeviceAvailable()
        Directory.Delete(camera, True)
        ' With the camera folder gone, the call throws a COMException carrying the no-device code,
        ' before the destination is created.
        Dim ex = Assert.Throws(Of COMException)(Sub() clsWIA.TransferImages(Path.GetFullPath(camera), dest, False))
        Assert.Equal(CInt(WIAErrors.WIA_S_NO_DEVICE_AVAILABLE), ex.ErrorCode)
        Assert.False(Directory.Exists(dest))
    End Sub

    <Fact>
    Public Sub RegisterWiaCamera_RegistersStartCommand_UnregisterTwiceFails()
        ' Any registration left by an earlier run is removed first; the COMException raised when
        ' none exists is ignored.
        Try
            clsWIA.UnRegisterWiaCamera()
        Catch ex As COMException
        End Try
        clsWIA.RegisterWiaCamera()
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\WIA\PersistentEvents\" & clsWIA.wiaEventDeviceConnected & "\BrabeTro")
            ' The start command ends with " -connect %1", and DeviceID "*" applies it to any
            ' device.
            Assert.EndsWith(" -connect %1", CStr(key.GetValue("Command")))
            Assert.Equal("*", CStr(key.GetValue("DeviceID")))
        End Using
        clsWIA.UnRegisterWiaCamera()
        ' Unregistering a second time throws.
        Assert.Throws(Of COMException)(Sub() clsWIA.UnRegisterWiaCamera())
    End Sub
End Class
