Imports Microsoft.Win32 
Imports System.IO
Imports System.Security.AccessControl



''' <summary>
''' Writes only under HKEY_CURRENT_USER\Software\Classes, so commands apply to the current user.
''' </summary>
Public NotInheritable Class FileShellExtension
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Registers a shell command.
    ''' </summary>
    ''' <param name="fileType">The file type.  For example, jpegfile.</param>
    ''' <param name="shellKeyName">The name of the shell key.  For example, MyApp.</param>
    ''' <param name="menuText">The text for the context menu command.</param>
    Public Shared Sub Register(fileType As String, shellKeyName As String, menuText As String)
        ' Command line to launch the application with.
        ' Assume the command line contains an argument as %L.
        Dim commandText As String = String.Format("""{0}"" ""%L""", Application.ExecutablePath)

        ' Registry key for the shell key.
        Dim regkeyShell As String = String.Format("{0}\shell\{1}", fileType, shellKeyName)

        ' CreateSubKey also opens an existing key, so registering again overwrites the text and
        ' command. A missing Software\Classes makes OpenSubKey return Nothing, and the resulting
        ' exception is shown in a message box.
        Try
            ' Create the shell key and set the display text.
            Using classes As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Classes", RegistryKeyPermissionCheck.ReadWriteSubTree, _
                        System.Security.AccessControl.RegistryRights.CreateSubKey), key As RegistryKey = classes.CreateSubKey(regkeyShell)
                key.SetValue(Nothing, menuText)
            End Using

            ' Create the command key and set the command line to run.
            Using classes As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Classes", RegistryKeyPermissionCheck.ReadWriteSubTree, _
                        System.Security.AccessControl.RegistryRights.CreateSubKey), key As RegistryKey = classes.CreateSubKey(String.Format("{0}\command", regkeyShell))
                ' Explorer runs this default value. The quotes keep the program path and the %L
                ' path each one argument when they contain spaces.
                key.SetValue(Nothing, commandText)
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Removes a shell command for a file type.
    ''' </summary>
    ''' <param name="fileType">The file type. For example, jpegfile.</param>
    ''' <param name="shellKeyName">The name of the shell key.  For example, MyApp.</param>
    Public Shared Sub Unregister(fileType As String, shellKeyName As String)
        ' Checked only in debug builds.
        Debug.Assert(Not String.IsNullOrEmpty(fileType) AndAlso Not String.IsNullOrEmpty(shellKeyName))

        ' Remove the key.
        Dim keyName As String = String.Format("{0}\shell\{1}", fileType, shellKeyName)

        Try
            ' Deletes the shell key together with its command subkey. A missing key throws and is
            ' ignored, so unregistering twice is silent.
            Using classes As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Classes", RegistryKeyPermissionCheck.ReadWriteSubTree, System.Security.AccessControl.RegistryRights.Delete)
                classes.DeleteSubKeyTree(keyName)
            End Using
        Catch ex As Exception
        End Try
        
    End Sub

    ''' <summary>
    ''' Registers a shell command for folders.
    ''' </summary>
    ''' <param name="shellKeyName">The name of the shell key.  For example, MyApp.</param>
    ''' <param name="menuText">The text for the context menu command.</param>
    Public Shared Sub RegisterFolder(shellKeyName As String, menuText As String)
        Dim commandText As String
        commandText = String.Format("""{0}"" ""%L""", Application.ExecutablePath)
        Dim FileType As String
        ' "Directory" is the shell class for folders. Register builds its own command line.
        FileType = "Directory"

        ' Register the command.
        Register(FileType, shellKeyName, menuText)
    End Sub

    ''' <summary>
    ''' Unregisters a shell command for folders.
    ''' </summary>
    ''' <param name="shellKeyName">The name of the shell key.  For example, MyApp.</param>
    Public Shared Sub UnregisterFolder(shellKeyName As String)
        Dim FileType As String
        FileType = "Directory"

        Debug.Assert(Not String.IsNullOrEmpty(FileType) AndAlso Not String.IsNullOrEmpty(shellKeyName))

        ' Unegister the command.
        Unregister(FileType, shellKeyName)
    End Sub
End Class
