' Registers and removes context-menu commands and an AutoPlay handler in the current user's
' registry, and checks the keys and values that are written. The constructor turns on the global
' no-message flag and points the settings file into a new temp folder, where the RegAutoPlay
' setting is stored. It also creates two parent keys that a new registry lacks. Each test
' registers, reads the entries back through Value, then removes them and checks that they are
' gone.
Imports Microsoft.Win32

''' <summary>The shell-extension and AutoPlay registrations in Mono's registry (~/.mono/registry).</summary>
Public Class ShellTests
    Private Const AutoPlay As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers"

    Public Sub New()
        ClsGlobal.gNoMsgBox = True
        ' CreateDirectory returns the new folder, and its FullName gives each instance a settings
        ' file of its own.
        ClsGlobal.gPhotoPrinterSettingsPath = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "shell-" & Guid.NewGuid.ToString("N"))).FullName, "BrabeTroSettings.XML")
        ' Keys every Windows profile has; a new Mono registry lacks them.
        Registry.CurrentUser.CreateSubKey("Software\Classes").Close()
        Registry.CurrentUser.CreateSubKey(AutoPlay).Close()
    End Sub

    Private Shared Function Value(key As String, Optional name As String = Nothing) As Object
        Using k = Registry.CurrentUser.OpenSubKey(key)
            ' A missing key yields Nothing; a name of Nothing reads the key's default value.
            Return If(k Is Nothing, Nothing, k.GetValue(name))
        End Using
    End Function

    <Fact>
    Public Sub FileShellExtension_RegistersFileAndFolderCommands_UnregisterTwiceIsSilent()
        FileShellExtension.Register("jpegfile", "OpenWithBrabeTro", "Mit BrabeTro öffnen")
        FileShellExtension.RegisterFolder("BrabeTro", "Mit BrabeTro öffnen")
        Assert.Equal("Mit BrabeTro öffnen", Value("Software\Classes\jpegfile\shell\OpenWithBrabeTro"))
        ' The command is the quoted executable path followed by a quoted %L.
        Assert.Equal("""" & Application.ExecutablePath & """ ""%L""", Value("Software\Classes\jpegfile\shell\OpenWithBrabeTro\command"))
        Assert.Equal("""" & Application.ExecutablePath & """ ""%L""", Value("Software\Classes\Directory\shell\BrabeTro\command"))
        FileShellExtension.Unregister("jpegfile", "OpenWithBrabeTro")
        FileShellExtension.UnregisterFolder("BrabeTro")
        ' A second Unregister of an entry that is already removed must not throw.
        FileShellExtension.Unregister("jpegfile", "OpenWithBrabeTro")
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Classes\jpegfile\shell\OpenWithBrabeTro"))
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Classes\Directory\shell\BrabeTro"))
    End Sub

    <Fact>
    Public Sub AutoPlayHandler_PerUser_RegistersImportVerbAndHandler_RemoveDeletesThem()
        ' From Windows 6 on (this machine's kernel version stands in) the handler goes to the per-user hive.
        Assert.True(Environment.OSVersion.Version.Major >= 6, "AutoPlayHandler writes machine-wide keys below version 6")
        Dim exe As String = "/opt/Brabe Tro/BrabeTro.exe"
        ' False registers the handler; True, used further down, removes it.
        ClsGlobal.AutoPlayHandler("BrabeTroTest", exe, False)
        ' The import verb puts "-i" before the file argument, while open passes only the file.
        Assert.Equal("""" & exe & """ ""-i"" ""%1""", Value("Software\Classes\BrabeTroTest\shell\import\command"))
        Assert.Equal("""" & exe & """ ""%1""", Value("Software\Classes\BrabeTroTest\shell\open\command"))
        Assert.Equal("BrabeTroTest", Value(AutoPlay & "\Handlers\BrabeTroTestAutoPlay", "InvokeProgID"))
        Assert.Equal("import", Value(AutoPlay & "\Handlers\BrabeTroTestAutoPlay", "InvokeVerb"))
        ' Under ShowPicturesOnArrival, the handler is listed as a value name with an empty string
        ' as its data.
        Assert.Equal("", Value(AutoPlay & "\EventHandlers\ShowPicturesOnArrival", "BrabeTroTestAutoPlay"))
        ' The setting records the registration state as the text "True" or "False".
        Assert.Equal("True", ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RegAutoPlay"))
        ClsGlobal.AutoPlayHandler("BrabeTroTest", exe, True)
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Classes\BrabeTroTest"))
        Assert.Null(Registry.CurrentUser.OpenSubKey(AutoPlay & "\Handlers\BrabeTroTestAutoPlay"))
        Assert.Null(Value(AutoPlay & "\EventHandlers\ShowPicturesOnArrival", "BrabeTroTestAutoPlay"))
        Assert.Equal("False", ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RegAutoPlay"))
    End Sub
End Class
