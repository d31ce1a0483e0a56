Imports System.IO

''' <summary>The viewer's properties dialog, and the open-with programs that the settings bring back at a start.</summary>
Partial Public Class MainViewerTests

    <Fact>
    Public Sub Properties_EditedComment_IsSetOnPictureAndSaved()
        Dim f As String = MakeTurnedJpeg("p.jpg")
        Dim before As Byte() = File.ReadAllBytes(f)
        Dim v As Form = Viewer("p.jpg")
        Dim state As Integer
        Dim comment As Byte() = Nothing
        Answer = Function(frm As Form)
                     If TypeOf frm IsNot BrabeTro.frmImgProp Then
                         ' The save question: Yes to the edited row, No to any row that focus leaves later.
                         If state < 2 Then Return False
                         All(frm).OfType(Of Button).First(Function(b) {"No", "Nein"}.Contains(b.Text.Replace("&", ""))).PerformClick()
                         Return True
                     End If
                     If state = 0 Then
                         state = 1
                         Dim tb As TextBox = All(frm).OfType(Of TextBox).First(Function(t) CType(t.Tag, clsExif.ExifProperty).ID = 37510)
                         ' Posted, so that the save questions (also the one that closing raises) come outside this timer's tick and the timer can answer them.
                         frm.BeginInvoke(New Action(Sub()
                                                        tb.Text = "Hallo"
                                                        tb.Modified = True ' as typing sets it
                                                        Run(frm, "txtProp1_Validated", tb, EventArgs.Empty)
                                                        comment = CType(Mb(frm, "_img"), Image).GetPropertyItem(37510).Value
                                                        state = 2
                                                        frm.Close()
                                                    End Sub))
                     End If
                     Return True
                 End Function
        Click(v, "mnuProperties_Click")
        Assert.True(comment IsNot Nothing, String.Join("|", Shown))
        Assert.Equal("Hallo", System.Text.Encoding.ASCII.GetString(comment).TrimEnd(Chr(0)))
        ' Saved into the file; libgdiplus writes no EXIF block into a JPEG, so the comment itself can't be read back under Mono.
        Assert.NotEqual(before, File.ReadAllBytes(f))
    End Sub

    <Fact>
    Public Sub OpenWith_SavedApplication_ComesBackAtStart_DeleteEndsItsAutoStart()
        Dim script As String = Path.Combine(Dir, "app.sh")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$1"" > """ & Dir & "/opened.txt""" & vbLf)
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        Dim frm As BrabeTro.frmMain = Main()
        ClsGlobal.SaveSetting("PhotoPrinter", "RegApps", "mnuOpenWithAppSaved", script)
        Run(frm, "InitRegApps")
        Dim v As Form = Viewer("a.jpg")
        Dim inMain As ToolStripItem = CType(Mb(Main(), "mnuOpenWith"), ToolStripMenuItem).DropDownItems("mnuOpenWithAppSaved")
        Dim inViewer As ToolStripMenuItem = CType(CType(Mb(v, "mnuOpenWith"), ToolStripMenuItem).DropDownItems("mnuOpenWithAppSaved"), ToolStripMenuItem)
        Assert.Equal(script, CStr(inMain.Tag))
        Assert.Equal(script, CStr(inViewer.Tag))
        ' Its "auto Start" sub-item marks it for the viewer's double click; its delete sub-item removes it everywhere.
        inViewer.DropDownItems(0).PerformClick()
        Assert.True(inViewer.Checked)
        inViewer.DropDownItems(1).PerformClick()
        Assert.False(CType(Mb(Main(), "mnuOpenWith"), ToolStripMenuItem).DropDownItems.ContainsKey("mnuOpenWithAppSaved"))
        Assert.False(CType(Mb(v, "mnuOpenWith"), ToolStripMenuItem).DropDownItems.ContainsKey("mnuOpenWithAppSaved"))
        Assert.DoesNotContain(script, File.ReadAllText(gPhotoPrinterSettingsPath))
        v.GetType.GetMethod("UcpB_StartViewer", Flags, Nothing, Type.EmptyTypes, Nothing).Invoke(v, Nothing)
        Pump(1500)
        Assert.False(File.Exists(Path.Combine(Dir, "opened.txt")))
    End Sub
End Class
