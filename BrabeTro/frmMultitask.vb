' Dialog for viewing and changing the main form list view's threading options. On load it copies
' MultiThread, FileMulti and MaxThreads from frmMain.Listview into its controls. OK writes them
' back to the list view and to ClsGlobal, while Cancel closes without writing anything.
Imports PictureListView
Imports LibBrabeTro

Public Class frmMultitask
    Implements IFrmLang

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        My.Forms.frmMain.Listview.MultiThread = ChkOn.Checked
        ClsGlobal.blnMultiThread = ChkOn.Checked

        My.Forms.frmMain.Listview.MaxThreads = CInt(nudThreads.Value)
        ' The global count is the larger of MaxThreads and the processor count, so 2 threads on an
        ' 8-processor machine gives 8.
        ClsGlobal.gmaxThreadCount = If(My.Forms.frmMain.Listview.MaxThreads > System.Environment.ProcessorCount, My.Forms.frmMain.Listview.MaxThreads, System.Environment.ProcessorCount)
        My.Forms.frmMain.Listview.FileMulti = chkMultiFile.Checked
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ChkOn_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkOn.CheckedChanged
        ' The thread count can be edited only while multithreading is switched on.
        nudThreads.Enabled = ChkOn.Checked
    End Sub

    Private Sub frmMultitask_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ChkOn.Checked = My.Forms.frmMain.Listview.MultiThread
        chkMultiFile.Checked = My.Forms.frmMain.Listview.FileMulti
        ' A MaxThreads of zero or less leaves the control's current value unchanged.
        If My.Forms.frmMain.Listview.MaxThreads > 0 Then nudThreads.Value = My.Forms.frmMain.Listview.MaxThreads
        Initlang()
    End Sub

    Public Sub Initlang(Optional Language As String = "") Implements IFrmLang.Initlang
        ' An empty argument keeps the current global language.
        If Language <> "" Then ClsGlobal.Language = Language
        ClsGlobal.InitLang(Me)
        ' "Deutsch" uses BrabeTro.chm; any other language is inserted, e.g. English gives
        ' BrabeTroEnglish.chm.
        Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language = "Deutsch", ".", ClsGlobal.Language & ".") & "chm"
    End Sub
End Class
