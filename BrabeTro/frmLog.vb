Imports System.IO
Imports LibBrabeTro

''' <summary>
''' Shows the program's log, the file that gLog writes (its location is set in frmMain_Load).
''' </summary>
Public Class frmLog
    Implements IFrmLang

    Private Sub frmLog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Initlang()
        txtLog.Text = ReadLog()
        txtLog.SelectionStart = txtLog.TextLength
        txtLog.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' The log writer keeps its file open, so it is flushed and read with shared access.
    ''' </summary>
    Friend Function ReadLog() As String
        Dim w As Microsoft.VisualBasic.Logging.FileLogTraceListener = ClsGlobal.gLog.DefaultFileLogWriter
        w.Flush()
        lblPath.Text = w.FullLogFileName
        If Not File.Exists(w.FullLogFileName) Then Return ""
        Using fs As New FileStream(w.FullLogFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using sr As New StreamReader(fs)
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        txtLog.Text = ReadLog()
        txtLog.SelectionStart = txtLog.TextLength
        txtLog.ScrollToCaret()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        If Language <> "" Then ClsGlobal.Language = Language
        ClsGlobal.InitLang(Me)
        Me.Text = ClsGlobal.GetLang("frmLogTitle", "Protokoll", Me)
        btnRefresh.Text = ClsGlobal.GetLang("btnRefresh", "Aktualisieren", Me)
        btnClose.Text = ClsGlobal.GetLang("btnClose", "Schließen", Me)
    End Sub
End Class
