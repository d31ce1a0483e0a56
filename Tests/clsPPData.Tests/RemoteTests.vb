Imports System.Net

''' <summary>Inserting a WebDAV folder, from the local test servers (.ci/servers, /tmp/brabetro-servers.env).</summary>
Public Class RemoteTests

    Private Shared Function Env(name As String) As String
        Return IO.File.ReadAllLines("/tmp/brabetro-servers.env").First(Function(l) l.StartsWith("BRABETRO_" & name & "=")).Split("="c)(1)
    End Function

    <Fact>
    Public Sub InsertWebDavFolder_CategoryWithItsPicturesAndThumbs()
        Using c As New Catalogue
            Dim name = "ppdata_" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim onDisk = Path.Combine(Env("DAV_ROOT"), name)
            Directory.CreateDirectory(onDisk)
            Try
                Catalogue.MakePicture(Path.Combine(onDisk, "r.jpg"))
                Dim cred As New NetworkCredential(Env("DAV_USER"), Env("DAV_PASS"))
                Dim server As New clsFTPWebDav.FTPProps(New Uri(Env("DAV_URL").TrimEnd("/"c)), "", "", cred, True, False, Nothing)
                Dim folder As New clsFTPWebDav.FTPProps(server.FullUri, "", name, cred, True, False, Nothing)
                folder.extFileInfo = clsFTPWebDav.FileExistsExt(folder, "")
                Catalogue.Invoke(c.Tree, "InsertFolder", folder, c.RootPCat, True, False, True, False, "", "", True, Nothing)
                Dim catID = CLng(c.Scalar("SELECT ID FROM Categories WHERE Name = '" & name & "'"))
                Assert.Equal(1L, CLng(c.Scalar("SELECT COUNT(*) FROM CategoriesOfPictures WHERE CategoryID = " & catID)))
                Assert.EndsWith(name & "/r.jpg", CStr(c.Scalar("SELECT File FROM Pictures WHERE Name = 'r.jpg'")))
                Assert.Equal(1L, CLng(c.Scalar("SELECT COUNT(DISTINCT PictureID) FROM Thumbs")))
            Finally
                Directory.Delete(onDisk, True)
            End Try
        End Using
    End Sub

End Class
