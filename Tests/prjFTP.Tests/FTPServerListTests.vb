Imports LibBrabeTro
Imports LibBrabeTro.clsFTPWebDav

Partial Public Class FTPJobsTests

    <Fact>
    Public Sub RemoveServer_FromTreeMenu_DeletesTheEntriesItsAddingSaved()
        Using h As New FTPHost
            Dim run As FTPProps = h.Root(False)
            Dim saved = Function() If(ClsGlobal.EnumSetting("PhotoPrinter", "FTPServer"), {}).Where(Function(e) e.Contains(h.Run)).ToList
            Dim ftpRoot As TreeNode = h.TV.Nodes.Find("ftp://", True)(0)
            ftpRoot.Expand()
            If ftpRoot.Nodes.Count > 0 Then h.TV.ClickNode(ftpRoot) ' with servers listed, the first click after expanding only clears the last expanded node
            For i As Integer = 1 To 2 ' the same server folder twice: the second entry is saved as "…_number2"
                Using FTPHost.Answer(Of frmLogonFTP)(
                    Sub(f)
                        FTPHost.Ctl(Of CheckBox)(f, "chkPassive").Checked = True
                        FTPHost.Ctl(Of TextBox)(f, "txtServer").Text = run.FullUri.ToString
                        FTPHost.Ctl(Of TextBox)(f, "txtUserName").Text = run.Credentials.UserName
                        FTPHost.Ctl(Of TextBox)(f, "txtPassword").Text = run.Credentials.Password
                        FTPHost.Ctl(Of Button)(f, "OK").PerformClick()
                    End Sub)
                    h.TV.ClickNode(ftpRoot)
                End Using
            Next
            Dim entries As List(Of String) = saved()
            Assert.Equal(2, entries.Count)
            Dim all As Integer = ClsGlobal.EnumSetting("PhotoPrinter", "FTPServer").Length
            h.TV.SelectedNode = ftpRoot.Nodes.Cast(Of TreeNode).First(Function(x) x.Name.Contains(h.Run))
            h.Reply = DialogResult.OK ' the box that ends Properties
            Using FTPHost.Answer(Of frmLogonFTP)(Sub(f) FTPHost.Ctl(Of Button)(f, "OK").PerformClick())
                Menu(h.TV, "CMnuPPFTPFolder", "cmnuProperties")
            End Using
            Assert.Equal(entries, saved())
            Assert.Equal(all, ClsGlobal.EnumSetting("PhotoPrinter", "FTPServer").Length) ' Properties saves the server under its own entry, not as another one
            For Each n As TreeNode In ftpRoot.Nodes.Cast(Of TreeNode).Where(Function(x) x.Name.Contains(h.Run)).ToList
                h.TV.SelectedNode = n
                h.Reply = DialogResult.Yes ' "Really remove the server from the list?"
                Menu(h.TV, "CMnuPPFTPFolder", "cmnuRemoveServer")
            Next
            Assert.Empty(saved())
            Assert.All(entries, Sub(s) Assert.Equal("", ClsGlobal.GetSetting("PhotoPrinter", s, "Address", "", "")))
        End Using
    End Sub
End Class
