Imports System.IO

''' <summary>
''' Puts a shortcut to the program on the user's desktop (frmInfo's "Link auf Desktop" and the
''' start-up re-registration in frmMain.ShowInfo), written the way RegisterSendTO writes its link.
''' </summary>
Public Class clsCreateDesktopLink
    Public Shared Sub CreateDesktopLink()
        Dim Desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        If Not Directory.Exists(Desktop) Then Directory.CreateDirectory(Desktop)
        Dim f As New ShellLink
        f.Path = Path.Combine(My.Application.Info.DirectoryPath, "BrabeTro.exe")
        f.IconPath = f.Path
        f.WorkingDirectory = My.Application.Info.DirectoryPath
        f.Save(Path.Combine(Desktop, "BrabeTro.lnk"))
    End Sub
End Class
