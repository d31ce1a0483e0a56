Imports System.IO
Imports System.Net
Imports LibBrabeTro.clsFTPWebDav

''' <summary>
''' Test host: a shown form with the FTP folder tree and the FTP list view joined as the program
''' joins them, plus the local FTP and WebDAV servers of .ci/servers (read from
''' /tmp/brabetro-servers.env or the environment).
''' </summary>
Public Class FTPHost
    Implements IDisposable

    Public ReadOnly Form As New Form With {.Width = 900, .Height = 600}
    Public ReadOnly TV As New TestTree
    Public ReadOnly LV As New TestList
    Public ReadOnly Run As String = "t001-" & Guid.NewGuid.ToString("N").Substring(0, 8)
    Private Shared _env As Dictionary(Of String, String)
    ''' <summary>Messages the program showed while the test ran; each is closed so the test goes on, and fails it.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The answer the next message box gets, as to a question the test expects; then it is cleared.</summary>
    Public Reply As DialogResult
    Private WithEvents _watch As New Timer With {.Interval = 300}

    Public Class TestTree
        Inherits clsFTPFolderTreeview
        Public Sub ClickNode(n As TreeNode)
            ClsFolderTreeview_NodeMouseClick(Me, New TreeNodeMouseClickEventArgs(n, MouseButtons.Left, 1, 0, 0))
        End Sub
    End Class

    Public Class TestList
        Inherits clsPictureFTPListview
        Public Sub Drop(e As DragEventArgs)
            Listview_DragDrop(Me, e)
        End Sub
        Public ReadOnly Property CopyMoveMenu As ContextMenuStrip
            Get
                Return cmnuCopyMove
            End Get
        End Property
        Public Sub DoubleClickItem()
            ucPictureListView_DoubleClick(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Shared Function Env(key As String) As String
        If _env Is Nothing Then
            _env = New Dictionary(Of String, String)
            Dim f As String = If(Environment.GetEnvironmentVariable("BRABETRO_SERVERS_ENV"), "/tmp/brabetro-servers.env")
            If File.Exists(f) Then
                For Each l As String In File.ReadAllLines(f)
                    Dim i As Integer = l.IndexOf("="c)
                    If i > 0 Then _env(l.Substring(0, i).Trim) = l.Substring(i + 1).Trim
                Next
            End If
        End If
        Dim v As String = Environment.GetEnvironmentVariable("BRABETRO_" & key)
        If String.IsNullOrEmpty(v) AndAlso _env.ContainsKey("BRABETRO_" & key) Then v = _env("BRABETRO_" & key)
        If String.IsNullOrEmpty(v) Then Throw New InvalidOperationException("BRABETRO_" & key & " not set: run .ci/servers")
        Return v
    End Function

    Public Shared Function ServerUrl(dav As Boolean) As String
        Return If(dav, RemoveLastSlash(Env("DAV_URL")), "ftp://" & Env("FTP_HOST") & ":" & Env("FTP_PORT"))
    End Function

    Public Shared Function Cred(dav As Boolean) As NetworkCredential
        Return If(dav, New NetworkCredential(Env("DAV_USER"), Env("DAV_PASS")), New NetworkCredential(Env("FTP_USER"), Env("FTP_PASS")))
    End Function

    Shared Sub New()
        ' A settings file of this run alone: the saved server list starts empty.
        ClsGlobal.gPhotoPrinterSettingsPath = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "t001-" & Guid.NewGuid.ToString("N").Substring(0, 8))).FullName, "BrabeTroSettings.XML")
    End Sub

    Public Sub New()
        If gStatusProgressbar Is Nothing Then gStatusProgressbar = New NonErrorToolStripProgressBar(New ToolStripProgressBar)
        If gApplication Is Nothing Then gApplication = New ApplicationServices.WindowsFormsApplicationBase ' as frmMain sets it
        LV.ThumbSize = 64 ' as frmMain sets it from the settings at start
        LV.Dock = DockStyle.Fill
        TV.Dock = DockStyle.Left
        Form.Controls.Add(LV)
        Form.Controls.Add(TV)
        TV.lvFTP = LV
        Form.Show()
        _watch.Start()
        Clipboard.SetText(" ") ' a desktop clipboard is never empty; Mono gives no data object for an empty one
        TV.InitialDir = Path.GetTempPath
        TV.LoadTree()
        Application.DoEvents()
    End Sub

    Private Sub _watch_Tick(sender As Object, e As EventArgs) Handles _watch.Tick
        For Each f As Form In Application.OpenForms
            If f.Modal AndAlso f.GetType.Name.Contains("MessageBox") Then
                If Reply <> DialogResult.None Then f.DialogResult = Reply : Reply = DialogResult.None : Exit For
                Dim fi As Reflection.FieldInfo = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Messages.Add(f.Text & ": " & If(fi Is Nothing, "", CStr(fi.GetValue(f))))
                f.Close()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>The server's root folder for this run, created on first use.</summary>
    Public Function Root(dav As Boolean) As FTPProps
        Dim server As New FTPProps(New Uri(ServerUrl(dav)), "", "", Cred(dav), True, False, Nothing)
        Dim r As New FTPProps(server.FullUri, "", Run, Cred(dav), True, False, Nothing)
        If Not FileExists(r, "") Then MakeDir(server.FullUri, Run, r.Credentials, True)
        Return r
    End Function

    ''' <summary>Props of an entry inside folder, a file when isFile is set.</summary>
    Public Shared Function Child(folder As FTPProps, name As String, Optional isFile As Boolean = True) As FTPProps
        Dim p As FTPProps
        If isFile Then
            p = New FTPProps(folder.ServerUri, name, folder.Folder, folder.Credentials, True, False, Nothing)
        Else
            p = New FTPProps(folder.FullUri, "", name, folder.Credentials, True, False, Nothing)
        End If
        p.extFileInfo = FileExistsExt(p, "")
        Return p
    End Function

    Public Shared Function Picture(Optional w As Integer = 64, Optional h As Integer = 48) As Bitmap
        Dim b As New Bitmap(w, h)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(Drawing.Color.SteelBlue)
            g.FillEllipse(Brushes.Orange, 4, 4, w \ 2, h \ 2)
        End Using
        Return b
    End Function

    ''' <summary>Uploads a made-up picture with the program's own upload and returns its props.</summary>
    Public Shared Function PutPicture(folder As FTPProps, name As String) As FTPProps
        Dim p As FTPProps = Child(folder, name)
        UploadImage(Picture(), p)
        p.extFileInfo = FileExistsExt(p, "")
        Return p
    End Function

    ''' <summary>
    ''' Answers the next modal form of type T with answer, as a user would, while the caller waits in it. Shown again
    ''' (the program found the answer failed, e.g. a logon that could not connect), it is cancelled, as a user giving
    ''' up, so the test fails on what the program reported instead of waiting for ever.
    ''' </summary>
    Public Shared Function Answer(Of T As Form)(act As Action(Of T)) As Timer
        Dim tm As New Timer With {.Interval = 200}
        Dim answered As Form = Nothing
        AddHandler tm.Tick, Sub()
                                For Each f As Form In Application.OpenForms
                                    If TypeOf f Is T AndAlso f.Visible AndAlso f.Modal AndAlso (answered Is Nothing OrElse f Is answered) Then
                                        If f Is answered Then f.DialogResult = DialogResult.Cancel Else answered = f : act(DirectCast(f, T))
                                        Exit For
                                    End If
                                Next
                            End Sub
        tm.Start()
        Return tm
    End Function

    Public Shared Function Ctl(Of T As Control)(f As Control, name As String) As T
        Return DirectCast(f.Controls.Find(name, True)(0), T)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _watch.Stop()
        Form.Close()
        Form.Dispose()
        If Messages.Count > 0 Then Throw New Xunit.Sdk.XunitException(String.Join(vbLf, Messages))
    End Sub
End Class
