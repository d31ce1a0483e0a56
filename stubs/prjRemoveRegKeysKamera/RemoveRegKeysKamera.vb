Imports Microsoft.Win32

' Stand-in for prjRemoveRegKeysKamera.exe, a helper program that is not in the repo. BrabeTro frmMain
' (mnuRemoveCameraHandler) starts it from the program folder without arguments, under an administrator
' account where needed, to remove the registry keys that make BrabeTro the camera handler. Those are the
' persistent WIA event registrations that clsWIA.RegisterWiaCamera makes under the name "BrabeTro"; the WIA
' stand-in (stubs/WIA) keeps them under HKEY_CURRENT_USER\Software\WIA\PersistentEvents\<event>\<name>.
' It removes them for every event, and ends without error when there are none.
Module RemoveRegKeysKamera
    Function Main() As Integer
        Using events As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\WIA\PersistentEvents", True)
            If events Is Nothing Then Return 0
            For Each eventID As String In events.GetSubKeyNames
                Using key As RegistryKey = events.OpenSubKey(eventID, True)
                    If key.OpenSubKey("BrabeTro") IsNot Nothing Then
                        key.DeleteSubKeyTree("BrabeTro")
                        Console.WriteLine("removed " & key.Name & "\BrabeTro")
                    End If
                End Using
            Next
        End Using
        Return 0
    End Function
End Module
