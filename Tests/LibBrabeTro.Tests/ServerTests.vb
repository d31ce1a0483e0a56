Imports System.Net
Imports LibBrabeTro.clsFTPWebDav

''' <summary>
''' clsFTPWebDav against the local FTP and WebDAV servers of .ci/servers (settings from
''' /tmp/brabetro-servers.env or the environment).
''' </summary>
Public Class ServerTests
    Shared Function Env(key As String) As String
        Dim f = "/tmp/brabetro-servers.env"
        If File.Exists(f) Then
            For Each l In File.ReadAllLines(f)
                If l.StartsWith(key & "=") Then Return l.Substring(key.Length + 1)
            Next
        End If
        Return Environment.GetEnvironmentVariable(key)
    End Function

    Shared Sub RoundTrip(server As Uri, cred As NetworkCredential)
        ClsGlobal.gNoMsgBox = True
        Dim folder = "t004-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim dir = TmpDir(), local = Path.Combine(dir, "p.jpg")
        Plain(30, 20, Color.Red).Save(local, Imaging.ImageFormat.Jpeg)
        Assert.True(MakeDir(server, folder, cred, True))
        Assert.True(UploadFile(local, server, folder, cred, True))
        Dim info = ListDirectoryDetails(server, folder, "", cred, True).Select(Function(l) New ExtFileInfo(l)).Single(Function(i) i.Name.EndsWith("p.jpg"))
        Assert.Equal(ExtFileInfo.ExtFileType.File, info.FileType)
        Assert.Equal(New FileInfo(local).Length, info.Size)
        Assert.True(Download(Path.Combine(dir, "back.jpg"), "p.jpg", server, folder, cred, True))
        Assert.Equal(File.ReadAllBytes(local), File.ReadAllBytes(Path.Combine(dir, "back.jpg")))
        Using img = DownloadImage("p.jpg", server, folder, cred, True)
            Assert.Equal(New Size(30, 20), img.Size)
        End Using
        Assert.True(DeleteFile("p.jpg", server, folder, cred, True))
        Assert.Empty(If(ListDirectory(server, folder, "", cred, True), {}))
        RemoveDirectory(server, folder, cred, True)
    End Sub

    <Fact> Public Sub Ftp_UploadListDownloadDelete()
        RoundTrip(New Uri("ftp://" & Env("BRABETRO_FTP_HOST") & ":" & Env("BRABETRO_FTP_PORT") & "/"), New NetworkCredential(Env("BRABETRO_FTP_USER"), Env("BRABETRO_FTP_PASS")))
    End Sub

    <Fact> Public Sub WebDav_UploadListDownloadDelete()
        RoundTrip(New Uri(Env("BRABETRO_DAV_URL")), New NetworkCredential(Env("BRABETRO_DAV_USER"), Env("BRABETRO_DAV_PASS")))
    End Sub
End Class
