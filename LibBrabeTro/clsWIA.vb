Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' HRESULTs of WIA that the program names (frmMain.mnuWIAScan_Click shows the member name as the
''' language key of a COMException's ErrorCode).
''' </summary>
Public Enum WIAErrors
    WIA_ERROR_GENERAL_ERROR = &H80210001
    WIA_ERROR_PAPER_JAM = &H80210002
    WIA_ERROR_PAPER_EMPTY = &H80210003
    WIA_ERROR_PAPER_PROBLEM = &H80210004
    WIA_ERROR_OFFLINE = &H80210005
    WIA_ERROR_BUSY = &H80210006
    WIA_ERROR_WARMING_UP = &H80210007
    WIA_ERROR_USER_INTERVENTION = &H80210008
    WIA_ERROR_ITEM_DELETED = &H80210009
    WIA_ERROR_DEVICE_COMMUNICATION = &H8021000A
    WIA_ERROR_INVALID_COMMAND = &H8021000B
    WIA_ERROR_INCORRECT_HARDWARE_SETTING = &H8021000C
    WIA_ERROR_DEVICE_LOCKED = &H8021000D
    WIA_ERROR_EXCEPTION_IN_DRIVER = &H8021000E
    WIA_ERROR_INVALID_DRIVER_RESPONSE = &H8021000F
    WIA_S_NO_DEVICE_AVAILABLE = &H80210015
    WIA_ERROR_CANCELLED = &H80210064
End Enum

''' <summary>
''' Camera import through WIA: registers the program for the device-connected event, and copies the
''' pictures of a device into a folder.
''' </summary>
Public Class clsWIA
    Const className As String = "clsWIA"
    Public Const wiaEventDeviceConnected As String = "{A28BBADE-64B6-11D2-A231-00C04FA31809}"
    Public Const wiaFormatJPEG As String = "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}"
    Const RegName As String = "BrabeTro"

    ''' <summary>The program's start command for the event: the device's ID follows "-connect".</summary>
    Private Shared Function RegCommand() As String
        Return Chr(34) & Application.ExecutablePath & Chr(34) & " -connect %1"
    End Function

    ''' <summary>
    ''' Registers the program for every device's connected event, so WIA starts it with -connect.
    ''' </summary>
    Public Shared Sub RegisterWiaCamera()
        gStatus = className & ".RegisterWiaCamera"
        Dim manager As New WIA.DeviceManager
        manager.RegisterPersistentEvent(RegCommand, RegName, GetLang("WIAImportDescription", "Bilder mit BrabeTro importieren", "general"), Application.ExecutablePath & ",0", wiaEventDeviceConnected, "*")
    End Sub

    ''' <summary>
    ''' Removes the registration; WIA raises an error when there is none.
    ''' </summary>
    Public Shared Sub UnRegisterWiaCamera()
        gStatus = className & ".UnRegisterWiaCamera"
        Dim manager As New WIA.DeviceManager
        manager.UnregisterPersistentEvent(RegCommand, RegName, GetLang("WIAImportDescription", "Bilder mit BrabeTro importieren", "general"), Application.ExecutablePath & ",0", wiaEventDeviceConnected, "*")
    End Sub

    ''' <summary>
    ''' Connects the device with this ID and copies its pictures. A device that is not connected gives
    ''' a COMException with WIA_S_NO_DEVICE_AVAILABLE.
    ''' </summary>
    Public Overloads Shared Sub TransferImages(ByVal DeviceID As String, ByVal destFolder As String, ByVal DeleteFromDevice As Boolean)
        Dim manager As New WIA.DeviceManager
        For Each info As WIA.DeviceInfo In manager.DeviceInfos
            If String.Equals(info.DeviceID, DeviceID, StringComparison.OrdinalIgnoreCase) Then
                TransferImages(info.Connect(), destFolder, DeleteFromDevice)
                Exit Sub
            End If
        Next
        Throw New COMException("WIA device not found: " & DeviceID, WIAErrors.WIA_S_NO_DEVICE_AVAILABLE)
    End Sub

    ''' <summary>
    ''' Copies every picture of the device as JPEG into destFolder (My Pictures when empty), under its
    ''' item name; a name that exists gets a number. With DeleteFromDevice each copied picture is removed
    ''' from the device.
    ''' </summary>
    Public Overloads Shared Sub TransferImages(ByVal device As WIA.Device, ByVal destFolder As String, ByVal DeleteFromDevice As Boolean)
        If String.IsNullOrEmpty(destFolder) Then destFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
        Directory.CreateDirectory(destFolder)
        ' Backwards, so removing an item leaves the indices still to come unchanged.
        For i As Integer = device.Items.Count To 1 Step -1
            Dim item As WIA.Item = device.Items(i)
            Dim img As WIA.ImageFile = CType(item.Transfer(wiaFormatJPEG), WIA.ImageFile)
            Dim fileName As String = CStr(item.Properties("Item Name").Value) & "." & img.FileExtension
            Dim dest As String = Path.Combine(destFolder, fileName)
            If File.Exists(dest) Then dest = GetcopyPath(destFolder, fileName, False)
            gStatus = className & ".TransferImages " & dest
            img.SaveFile(dest)
            If DeleteFromDevice Then device.Items.Remove(i)
        Next
    End Sub
End Class
