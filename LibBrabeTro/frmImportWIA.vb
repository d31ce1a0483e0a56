' Lets the user choose an import base path and a subfolder under it, filling both text boxes from
' folder dialogs. Paths typed by hand go through CorrectDir on validation, but only once a key has
' been pressed in the box. On first load, init runs the language setup a single time, which
' localizes the form. In release builds it also chooses the help file. AddFilesToCol gathers file
' names from a whole directory tree into a caller's collection.
Imports System.Collections.Specialized
Public Class frmImportWIA
    Implements IFrmLang

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs) Handles Me.HelpRequested
    End Sub

    Private Sub btnSelPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelPath.Click
        ' The dialog opens at the typed base path, or at My Pictures when the box is empty.
        fbDlg.SelectedPath = If(String.IsNullOrEmpty(Me.txtPath.Text), Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), Me.txtPath.Text)
        If fbDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtPath.Text = fbDlg.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Walks depth-first, adding each subdirectory's files before descending into it, so files
    ''' lying directly in path itself are not added. Col is shared by every recursive call, so one
    ''' collection gathers the whole tree. gStatus is updated before each directory is read, so it
    ''' names the directory in progress if GetFiles or GetDirectories throws.
    ''' </summary>
    Private Sub AddFilesToCol(ByVal path As String, ByRef Col As StringCollection)
        gStatus = "frmImport.AddFilesToCol Start"
        For Each Dir As String In IO.Directory.GetDirectories(path)
            gStatus = "frmImport.AddFilesToCol Adding Dir:" & Dir
            Col.AddRange(IO.Directory.GetFiles(Dir))
            AddFilesToCol(Dir, Col)
        Next
    End Sub

    Private Sub btnSelFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelFolder.Click
        ' An empty base path is defaulted so Combine and the prefix test below have a base to work
        ' from.
        If String.IsNullOrEmpty(txtPath.Text) Then
            txtPath.Text = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
        End If
        fbDlg.SelectedPath = IO.Path.Combine(txtPath.Text, txtFolder.Text)
        If fbDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' When the pick lies in the base path, the folder keeps the rest: "C:\Pics" and
            ' "C:\Pics\Trip" give "Trip". Otherwise the pick is split, "D:\Other\Trip" giving
            ' path "D:\Other" and folder "Trip".
            Dim basePath As String = Me.txtPath.Text.TrimEnd(IO.Path.DirectorySeparatorChar)
            If String.Equals(fbDlg.SelectedPath, basePath, StringComparison.OrdinalIgnoreCase) OrElse fbDlg.SelectedPath.StartsWith(basePath & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                Me.txtFolder.Text = fbDlg.SelectedPath.Substring(basePath.Length).TrimStart(IO.Path.DirectorySeparatorChar)
            Else
                Me.txtPath.Text = IO.Path.GetDirectoryName(fbDlg.SelectedPath)
                Me.txtFolder.Text = IO.Path.GetFileName(fbDlg.SelectedPath)
            End If
        End If
    End Sub

    Private _DestDir As String

#Region " Di.Images Liste"

    Private _Items As WIA.Items
    Private _Initialized As Boolean
#End Region

    Private Sub frmImport_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not _Initialized Then
            init()
        End If
    End Sub
    Friend Sub init()
        ' The guard makes repeated calls harmless, so calling init before showing the form and
        ' then Load sets up the language only once.
        If _Initialized Then Exit Sub
        _Initialized = True
        Initlang("")
    End Sub
    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        ' An empty argument keeps the current global language.
        If Language <> "" Then
            ClsGlobal.Language(True) = Language
        End If
        ClsGlobal.InitLang(Me, 0, "")

#If Not DEBUG Then
        ' German uses "BrabeTro.chm"; "English" gives
        ' "BrabeTroEnglish.chm".
        Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language(True) = "Deutsch", ".", ClsGlobal.Language(True) & ".") & "chm"
#End If
    End Sub
    ''' <summary>
    ''' Any keypress sets this, and it is never cleared, so every later validation runs CorrectDir;
    ''' paths filled only by the dialogs skip it.
    ''' </summary>
    Private blnPathEdited As Boolean
    Private Sub txtPath_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPath.KeyPress
        blnPathEdited = True
    End Sub

    Private Sub txtPath_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtPath.Validating
        If blnPathEdited Then
            txtPath.Text = CorrectDir(Me.txtPath.Text)
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click


    End Sub
End Class
