' Runs one round trip through clsFTPWebDav against an FTP and a WebDAV server whose addresses and
' logins come from an env file or the environment. RoundTrip makes a folder of random name,
' uploads a small JPEG, lists it, downloads it as file and as image, builds its thumbnails, then
' deletes the files and the folder, so each step relies on the ones before it. Message boxes are
' turned off first so a failing call returns instead of waiting for an answer.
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
                ' A KEY=value line in the file wins over the environment; the value is everything
                ' after the first "=".
                If l.StartsWith(key & "=") Then Return l.Substring(key.Length + 1)
            Next
        End If
        Return Environment.GetEnvironmentVariable(key)
    End Function

    Shared Sub RoundTrip(server As Uri, cred As NetworkCredential, passive As Boolean)
        ClsGlobal.gNoMsgBox = True
        ' A random folder name keeps runs apart on a shared server.
        Dim folder = "t004-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim dir = TmpDir(), local = Path.Combine(dir, "p.jpg")
        Plain(30, 20, Color.Red).Save(local, Imaging.ImageFormat.Jpeg)
        Assert.True(MakeDir(server, folder, cred, passive))
        Assert.True(UploadFile(local, server, folder, cred, passive))
        ' Each listing line is parsed into ExtFileInfo, and exactly one must end in p.jpg.
        Dim info = ListDirectoryDetails(server, folder, "", cred, passive).Select(Function(l) New ExtFileInfo(l)).Single(Function(i) i.Name.EndsWith("p.jpg"))
        Assert.Equal(ExtFileInfo.ExtFileType.File, info.FileType)
        Assert.Equal(New FileInfo(local).Length, info.Size)
        ' The folder's lone picture is not taken for the folder itself.
        Assert.NotEqual(ExtFileInfo.ExtFileType.File, If(FileExistsExt(New FTPProps(server, "", folder, cred, passive, False, Nothing))?.FileType, ExtFileInfo.ExtFileType.undefined))
        Assert.True(Download(Path.Combine(dir, "back.jpg"), "p.jpg", server, folder, cred, passive))
        Assert.Equal(File.ReadAllBytes(local), File.ReadAllBytes(Path.Combine(dir, "back.jpg")))
        Using img = DownloadImage("p.jpg", server, folder, cred, passive)
            Assert.Equal(New Size(30, 20), img.Size)
        End Using
        ' The first thumbnail is made from the picture and stored beside it.
        clsGrafics.ThumbSize = 64
        Dim large As Image = Nothing, small As Image = Nothing
        GetThumbsOfFTPProps(New FTPProps(server, "p.jpg", folder, cred, passive, False, Nothing), large, small)
        ' With ThumbSize 64 the large thumbnail is 64 wide and the small one half that, 32.
        Assert.Equal({64, 32}, {large.Width, small.Width})
        ' The stored thumbnail is named after the size, p_Thumb64.jpg, and must go before the
        ' folder can be empty.
        Assert.True(DeleteFile("p_Thumb64.jpg", server, folder, cred, passive))
        Assert.True(DeleteFile("p.jpg", server, folder, cred, passive))
        ' A listing of Nothing counts as an empty folder.
        Assert.Empty(If(ListDirectory(server, folder, "", cred, passive), {}))
        RemoveDirectory(server, folder, cred, passive)
    End Sub

    <Fact> Public Sub Ftp_UploadListDownloadDelete()
        RoundTrip(New Uri("ftp://" & Env("BRABETRO_FTP_HOST") & ":" & Env("BRABETRO_FTP_PORT") & "/"), New NetworkCredential(Env("BRABETRO_FTP_USER"), Env("BRABETRO_FTP_PASS")), False)
    End Sub

    <Fact> Public Sub WebDav_UploadListDownloadDelete()
        RoundTrip(New Uri(Env("BRABETRO_DAV_URL")), New NetworkCredential(Env("BRABETRO_DAV_USER"), Env("BRABETRO_DAV_PASS")), False)
    End Sub
End Class
