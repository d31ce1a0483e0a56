' Stand-in for Windows Image Acquisition (WIA), the COM device library that LibBrabeTro.clsWIA and BrabeTro's
' frmMain use. Written from those callers only. It is a plain stand-in for the devices:
' - a camera whose pictures are the files of the folder in the environment variable BRABETRO_WIA_CAMERA;
' - a scanner whose scan is the first picture of the folder in BRABETRO_WIA_SCANNER.
' A device is connected while its folder exists; its DeviceID is the folder's full path. Its dialogs are
' small modal forms listing the devices or pictures, with OK and Cancel. Errors are COMExceptions with the
' WIA HRESULTs (&H80210015: no device available, &H80210064: cancelled, when CancelError is set).
' Persistent event registrations are kept in the (on Mono emulated) registry under HKCU\Software\WIA.
' The camera-connected event (OnEvent) is raised when a device folder appears.

Public Enum WiaDeviceType
    UnspecifiedDeviceType = 0
    ScannerDeviceType = 1
    CameraDeviceType = 2
End Enum

Public Enum WiaImageIntent
    UnspecifiedIntent = 0
    ColorIntent = 1
    GrayscaleIntent = 2
    TextIntent = 4
End Enum

Public Enum WiaImageBias
    MinimizeSize = 65536
    MaximizeQuality = 131072
End Enum

Friend Module Devices
    Friend Const NoDevice As Integer = &H80210015
    Friend Const Cancelled As Integer = &H80210064
    Friend Const FormatJPEG As String = "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}"
    Friend ReadOnly PictureExtensions As String() = {".jpg", ".jpeg", ".jpe", ".png", ".bmp", ".gif", ".tif", ".tiff"}

    ''' <summary>The folders of the connected devices with their type.</summary>
    Friend Function Connected() As List(Of DeviceInfo)
        Dim result As New List(Of DeviceInfo)
        For Each entry In {New KeyValuePair(Of String, WiaDeviceType)("BRABETRO_WIA_CAMERA", WiaDeviceType.CameraDeviceType),
                           New KeyValuePair(Of String, WiaDeviceType)("BRABETRO_WIA_SCANNER", WiaDeviceType.ScannerDeviceType)}
            Dim folder As String = Environment.GetEnvironmentVariable(entry.Key)
            If Not String.IsNullOrEmpty(folder) AndAlso Directory.Exists(folder) Then result.Add(New DeviceInfo(Path.GetFullPath(folder), entry.Value))
        Next
        Return result
    End Function

    Friend Function Pictures(ByVal folder As String) As List(Of String)
        Dim files As New List(Of String)
        For Each f As String In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
            If Array.IndexOf(PictureExtensions, Path.GetExtension(f).ToLowerInvariant) <> -1 Then files.Add(f)
        Next
        files.Sort(StringComparer.Ordinal)
        Return files
    End Function

    ''' <summary>A modal list to pick one entry from; Nothing when cancelled.</summary>
    Friend Function Choose(ByVal title As String, ByVal entries As IList(Of String)) As Object
        Using f As New Form, lst As New ListBox, ok As New Button, cancel As New Button
            f.Text = title
            f.Name = "WIAStandInDialog"
            f.ClientSize = New Drawing.Size(360, 240)
            lst.SetBounds(8, 8, 344, 190)
            For Each e As String In entries
                lst.Items.Add(e)
            Next
            If lst.Items.Count > 0 Then lst.SelectedIndex = 0
            ok.Text = "OK" : ok.DialogResult = DialogResult.OK : ok.SetBounds(196, 206, 75, 26)
            cancel.Text = "Cancel" : cancel.DialogResult = DialogResult.Cancel : cancel.SetBounds(277, 206, 75, 26)
            f.Controls.AddRange({lst, ok, cancel})
            f.AcceptButton = ok
            f.CancelButton = cancel
            If f.ShowDialog() <> DialogResult.OK OrElse lst.SelectedIndex < 0 Then Return Nothing
            Return lst.SelectedIndex
        End Using
    End Function
End Module

Public Class DeviceInfo
    Private ReadOnly _type As WiaDeviceType
    Friend Sub New(ByVal deviceID As String, ByVal type As WiaDeviceType)
        Me.DeviceID = deviceID
        _type = type
    End Sub
    Public ReadOnly Property DeviceID As String
    Public ReadOnly Property Type As WiaDeviceType
        Get
            Return _type
        End Get
    End Property
    Public Function Connect() As Device
        If Not Directory.Exists(DeviceID) Then Throw New COMException("The device is not connected.", NoDevice)
        Return New Device(Me)
    End Function
End Class

Public Class DeviceInfos
    Implements IEnumerable
    Private ReadOnly _list As List(Of DeviceInfo) = Connected()
    Public ReadOnly Property Count As Integer
        Get
            Return _list.Count
        End Get
    End Property
    ''' <summary>1-based index, or a DeviceID.</summary>
    Default Public ReadOnly Property Item(ByVal index As Object) As DeviceInfo
        Get
            If TypeOf index Is String Then
                Dim d As DeviceInfo = _list.Find(Function(x) String.Equals(x.DeviceID, CStr(index), StringComparison.OrdinalIgnoreCase))
                If d Is Nothing Then Throw New COMException("No such device: " & CStr(index), NoDevice)
                Return d
            End If
            Return _list(CInt(index) - 1)
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _list.GetEnumerator
    End Function
End Class

Public Class Device
    Private ReadOnly _info As DeviceInfo
    Friend Sub New(ByVal info As DeviceInfo)
        _info = info
        Dim files As List(Of String) = Pictures(info.DeviceID)
        ' A scanner has one item: the page on its glass.
        If info.Type = WiaDeviceType.ScannerDeviceType AndAlso files.Count > 1 Then files.RemoveRange(1, files.Count - 1)
        Items = New Items(files)
    End Sub
    Public ReadOnly Property DeviceID As String
        Get
            Return _info.DeviceID
        End Get
    End Property
    Public ReadOnly Property Type As WiaDeviceType
        Get
            Return _info.Type
        End Get
    End Property
    Public ReadOnly Property Items As Items
End Class

Public Class Items
    Implements IEnumerable
    Private ReadOnly _list As New List(Of Item)
    Friend Sub New(ByVal files As List(Of String))
        For Each f As String In files
            _list.Add(New Item(f))
        Next
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return _list.Count
        End Get
    End Property
    ''' <summary>1-based.</summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Item
        Get
            Return _list(index - 1)
        End Get
    End Property
    ''' <summary>Deletes the picture from the device (1-based index).</summary>
    Public Sub Remove(ByVal index As Integer)
        File.Delete(_list(index - 1).ItemID)
        _list.RemoveAt(index - 1)
    End Sub
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _list.GetEnumerator
    End Function
End Class

Public Class [Property]
    Friend Sub New(ByVal name As String, ByVal value As Object)
        Me.Name = name
        Me.Value = value
    End Sub
    Public ReadOnly Property Name As String
    Public ReadOnly Property Value As Object
End Class

Public Class Properties
    Private ReadOnly _list As New List(Of [Property])
    Friend Sub Add(ByVal name As String, ByVal value As Object)
        _list.Add(New [Property](name, value))
    End Sub
    ''' <summary>
    ''' Only names are matched here: a number is turned into its text, so Properties(1) looks for a
    ''' property named "1" and throws, while WIA also takes a 1-based index or a PropertyID.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As Object) As [Property]
        Get
            Dim p As [Property] = _list.Find(Function(x) x.Name = CStr(name))
            If p Is Nothing Then Throw New COMException("No such property: " & CStr(name), &H80004005)
            Return p
        End Get
    End Property
End Class

Public Class Item
    Friend Sub New(ByVal file As String)
        ItemID = file
        Properties.Add("Item Name", Path.GetFileNameWithoutExtension(file))
    End Sub
    Public ReadOnly Property ItemID As String
    Public ReadOnly Property Properties As New Properties
    ''' <summary>The picture as an ImageFile, converted to JPEG when that format is asked for.</summary>
    Public Function Transfer(Optional ByVal FormatID As String = FormatJPEG) As Object
        If Not File.Exists(ItemID) Then Throw New COMException("The item was deleted.", &H80210009)
        ' Only a JPEG request changes the bytes; any other FormatID is ignored and the file comes
        ' back in its own format, while WIA delivers the format asked for. The default is JPEG
        ' here, while WIA's Transfer defaults to BMP.
        Return New ImageFile(File.ReadAllBytes(ItemID), Path.GetExtension(ItemID).TrimStart("."c).ToLowerInvariant, FormatID)
    End Function
End Class

Public Class ImageFile
    Private ReadOnly _data As Byte()
    Friend Sub New(ByVal data As Byte(), ByVal extension As String, ByVal formatID As String)
        If String.Equals(formatID, FormatJPEG, StringComparison.OrdinalIgnoreCase) AndAlso extension <> "jpg" AndAlso extension <> "jpeg" Then
            Using src As New MemoryStream(data), img As Drawing.Image = Drawing.Image.FromStream(src), dst As New MemoryStream
                img.Save(dst, Drawing.Imaging.ImageFormat.Jpeg)
                data = dst.ToArray
            End Using
            extension = "jpg"
        End If
        _data = data
        FileExtension = extension
    End Sub
    Public ReadOnly Property FileExtension As String
    ''' <summary>Writes the picture; an existing file is not overwritten.</summary>
    Public Sub SaveFile(ByVal Filename As String)
        If File.Exists(Filename) Then Throw New COMException("The file exists: " & Filename, &H80070050)
        File.WriteAllBytes(Filename, _data)
    End Sub
End Class

Public Class CommonDialog
    ''' <summary>Picks a device (a list when there are several, or when AlwaysSelectDevice); Nothing when cancelled.</summary>
    Public Function ShowSelectDevice(Optional ByVal DeviceType As WiaDeviceType = WiaDeviceType.UnspecifiedDeviceType, Optional ByVal AlwaysSelectDevice As Boolean = False, Optional ByVal CancelError As Boolean = False) As Device
        Dim list As List(Of DeviceInfo) = Connected().FindAll(Function(d) DeviceType = WiaDeviceType.UnspecifiedDeviceType OrElse d.Type = DeviceType)
        If list.Count = 0 Then Throw New COMException("No WIA device is available.", NoDevice)
        If list.Count = 1 AndAlso Not AlwaysSelectDevice Then Return list(0).Connect()
        Dim i As Object = Choose("Select Device", list.ConvertAll(Function(d) d.Type.ToString & ": " & d.DeviceID))
        If i Is Nothing Then
            If CancelError Then Throw New COMException("The user cancelled.", Cancelled)
            Return Nothing
        End If
        Return list(CInt(i)).Connect()
    End Function

    ''' <summary>Selects a device, then the picture to acquire; Nothing when cancelled.</summary>
    Public Function ShowAcquireImage(Optional ByVal DeviceType As WiaDeviceType = WiaDeviceType.UnspecifiedDeviceType, Optional ByVal Intent As WiaImageIntent = WiaImageIntent.UnspecifiedIntent, Optional ByVal Bias As WiaImageBias = WiaImageBias.MaximizeQuality, Optional ByVal FormatID As String = FormatJPEG, Optional ByVal AlwaysSelectDevice As Boolean = False, Optional ByVal UseCommonUI As Boolean = True, Optional ByVal CancelError As Boolean = False) As ImageFile
        ' Intent and Bias are never read in this stub, while WIA uses them to set up the scan;
        ' FormatID also defaults to JPEG here rather than WIA's BMP.
        Dim dev As Device = ShowSelectDevice(DeviceType, AlwaysSelectDevice, CancelError)
        If dev Is Nothing Then Return Nothing
        If dev.Items.Count = 0 Then Throw New COMException("The device has no picture.", &H80210003)
        Dim index As Object = 0
        If UseCommonUI Then
            Dim names As New List(Of String)
            For Each it As Item In dev.Items
                names.Add(Path.GetFileName(it.ItemID))
            Next
            index = Choose(If(dev.Type = WiaDeviceType.ScannerDeviceType, "Scan", "Acquire Image"), names)
            If index Is Nothing Then
                If CancelError Then Throw New COMException("The user cancelled.", Cancelled)
                Return Nothing
            End If
        End If
        Return CType(dev.Items(CInt(index) + 1).Transfer(FormatID), ImageFile)
    End Function
End Class

Public Class CommonDialogClass
    Inherits CommonDialog
End Class

Public Delegate Sub _IDeviceManagerEvents_OnEventEventHandler(ByVal EventID As String, ByVal DeviceID As String, ByVal ItemID As String)

Public Interface IDeviceManager
    Sub RegisterEvent(ByVal EventID As String, Optional ByVal DeviceID As String = "*")
    Event OnEvent As _IDeviceManagerEvents_OnEventEventHandler
End Interface

Public Class DeviceManager
    Implements IDeviceManager
    Public Event OnEvent As _IDeviceManagerEvents_OnEventEventHandler Implements IDeviceManager.OnEvent
    Private Const RegistryKey As String = "Software\WIA\PersistentEvents"
    Private ReadOnly _watchers As New List(Of FileSystemWatcher)

    Public ReadOnly Property DeviceInfos As DeviceInfos
        Get
            Return New DeviceInfos
        End Get
    End Property

    ''' <summary>
    ''' Raises OnEvent(EventID, DeviceID, "") when the folder of the device (of any device for "*") appears,
    ''' on the thread that registered when it has a message loop.
    ''' </summary>
    Public Sub RegisterEvent(ByVal EventID As String, Optional ByVal DeviceID As String = "*") Implements IDeviceManager.RegisterEvent
        Dim context As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Dim folders As New List(Of String)
        For Each name As String In {"BRABETRO_WIA_CAMERA", "BRABETRO_WIA_SCANNER"}
            Dim folder As String = Environment.GetEnvironmentVariable(name)
            If Not String.IsNullOrEmpty(folder) Then folders.Add(Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar))
        Next
        For Each folder As String In folders
            If DeviceID <> "*" AndAlso Not String.Equals(folder, DeviceID, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim parent As String = Path.GetDirectoryName(folder)
            If Not Directory.Exists(parent) Then Continue For
            Dim w As New FileSystemWatcher(parent, Path.GetFileName(folder))
            w.NotifyFilter = NotifyFilters.DirectoryName
            Dim id As String = folder
            ' EventID only labels the raised event: a registration fires when the device folder is
            ' created, whatever event it names, while WIA raises OnEvent only for the event kind
            ' that was registered.
            AddHandler w.Created, Sub(s, e)
                                      If context Is Nothing Then
                                          RaiseEvent OnEvent(EventID, id, "")
                                      Else
                                          context.Post(Sub(state) RaiseEvent OnEvent(EventID, id, ""), Nothing)
                                      End If
                                  End Sub
            w.EnableRaisingEvents = True
            _watchers.Add(w)
        Next
    End Sub

    ''' <summary>Registers a program to start on a device event, kept in the registry.</summary>
    Public Sub RegisterPersistentEvent(ByVal Command As String, ByVal Name As String, ByVal Description As String, ByVal Icon As String, ByVal EventID As String, Optional ByVal DeviceID As String = "*")
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegistryKey & "\" & EventID & "\" & Name)
            key.SetValue("Command", Command)
            key.SetValue("Description", Description)
            key.SetValue("Icon", Icon)
            key.SetValue("DeviceID", DeviceID)
        End Using
    End Sub

    Public Sub UnregisterPersistentEvent(ByVal Command As String, ByVal Name As String, ByVal Description As String, ByVal Icon As String, ByVal EventID As String, Optional ByVal DeviceID As String = "*")
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegistryKey & "\" & EventID, True)
            If key Is Nothing OrElse key.OpenSubKey(Name) Is Nothing Then Throw New COMException("The event is not registered.", &H80004005)
            key.DeleteSubKeyTree(Name)
        End Using
    End Sub
End Class

Public Class DeviceManagerClass
    Inherits DeviceManager
End Class
