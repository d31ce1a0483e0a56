' Lets the user pick pictures from a camera folder and copy or move them into a dated subfolder of
' an import directory. ImportPicturesFromCamera drives everything: it runs init, restores the
' saved import directory and window bounds, and gathers files from the source tree with
' AddFilesToCol. It then fills the picture list view and proposes a target from the pictures' date
' range, then shows the form modally. After OK it copies or moves the checked files and saves
' settings. The event handlers only adjust the path text boxes, the status strip layout and the
' language.
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling

Public Class frmImport
    Implements LibBrabeTro.IFrmLang

#Region "Private Properties"
    ''' <summary>
    ''' Starts as the saved import directory, then becomes the full target path (path plus folder)
    ''' once the user confirms.
    ''' </summary>
    Private _DestDir As String
    Private _frmMain As frmMain
    ''' <summary>
    ''' Only used for the check that source and target don't contain each other.
    ''' </summary>
    Private _SourceDir As String
    ''' <summary>
    ''' Guards init so it runs once, whether it is reached from ImportPicturesFromCamera or from the
    ''' Load event.
    ''' </summary>
    Private _Initialized As Boolean
    'True wenn der Nutzer den Pfad geändert hat
    Private blnPathEdited As Boolean
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns True when the dialog ends with OK, even if nothing was copied, and False on cancel
    ''' or an exception. DestDir is the fallback for the import directory and receives the final
    ''' target only after a copy or move loop has run.
    ''' </summary>
    Public Function ImportPicturesFromCamera(ByVal SourceDir As String, ByRef DestDir As String, ByRef pfrmMain As frmMain) As Boolean
        gStatus = "frmImport.ImportPicturesFromCamera Start"
        Dim colDir As New System.Collections.Specialized.StringCollection
        Dim lng As Integer
        Try
            Me.Cursor = Cursors.WaitCursor

            gStatus = "frmImport.ImportPicturesFromCamera Init"
            init()

            Me.Show()

            _SourceDir = SourceDir
            ' A saved ImportDir setting takes precedence over the passed DestDir, which only
            ' serves as the default.
            _DestDir = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "ImportDir", DestDir)

            ' This is a plain substring test, so a source of E:\DCIM and a target of
            ' E:\DCIM\Sorted match in either order. It only warns; the import goes on.
            If Not String.IsNullOrEmpty(_SourceDir) AndAlso Not String.IsNullOrEmpty(_DestDir) AndAlso (_SourceDir.IndexOf(_DestDir) <> -1 OrElse _DestDir.IndexOf(_SourceDir) <> -1) Then
                MsgBox(GetLang("DirContainsEachOther", "Das Zielverzeichnis darf nicht im selben Ordner liegen!", Me))
            End If

            ' Restores the last window bounds; the current bounds serve as the default when
            ' nothing is saved.
            Me.Bounds = ClsGlobal.strBoundsToRect(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmImportBounds", Me.Bounds.ToString))

            _frmMain = pfrmMain

            gStatus = "frmImport.ImportPicturesFromCamera AddFilesToCol"
            ' Throws if SourceDir doesn't exist; the outer Catch then reports it and the function
            ' returns False.
            AddFilesToCol(SourceDir, colDir)

            With _frmMain.Listview
                ' The properties are copied first so that the raw settings on the next three lines
                ' override the copied values.
                PictureListView.ucPictureListview.CopyPropertiesFromUcListviewToUcListview(_frmMain.Listview, UcPictureListview)
                UcPictureListview.CheckRawItem = True
                UcPictureListview.ShowRaw = True
                UcPictureListview.RawExtension = _frmMain.RawExt

                ' Clears checks left from an earlier import before the new files are loaded.
                UcPictureListview.ColChecked.Clear()

                gStatus = "frmImport.ImportPicturesFromCamera LoadListView"
                UcPictureListview.LoadListView(colDir)

                Try
                    ' Proposes a folder of the form yyyy\yyyy_MM_dd_yyyy_MM_dd from the oldest and
                    ' newest creation dates of the loaded pictures. If this fails, the error is
                    ' logged and txtPath is also left unset, since it is in the same Try.
                    txtFolder.Text = System.IO.Path.Combine(UcPictureListview.MinCreateDate.ToString("yyyy"), UcPictureListview.MinCreateDate.ToString("yyyy_MM_dd") & "_" & UcPictureListview.MaxCreateDate.ToString("yyyy_MM_dd"))
                    ' Falls back to My Pictures when no import directory is known.
                    txtPath.Text = If(Not String.IsNullOrEmpty(_DestDir), _DestDir, Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
                Catch ex As Exception
                    gLog.WriteException(ex, TraceEventType.Error, MakeErrText(ex))
                End Try

                Me.Cursor = Cursors.Default

                ' ShowDialog throws for a form that is already visible, so the form, shown earlier
                ' for initialisation, is hidden first.
                Me.Visible = False
                gStatus = "frmImport.ImportPicturesFromCamera ShowDialog"
                Dim result As Windows.Forms.DialogResult
                Try
                    result = Me.ShowDialog(frmMain)
                Catch ex As Exception
                    HandleError(ex, "frmImport.ImportPicturesFromCamera")
                End Try

                If result = Windows.Forms.DialogResult.OK Then
                    If UcPictureListview.CheckedItems.Count > 0 Then
                        Try
                            ' The target is the chosen path plus the dated folder, e.g. C:\Pics
                            ' plus 2xxx\... gives C:\Pics\2xxx\...
                            _DestDir = System.IO.Path.Combine(txtPath.Text, txtFolder.Text)
                            ' If the combined path isn't rooted, nothing is copied or moved and no
                            ' message appears.
                            If System.IO.Path.IsPathRooted(_DestDir) Then
                                If Not Me.chkDelSource.Checked Then
                                    If MsgBox(String.Format(GetLang("CopyFilesFromCamera", "Möchten Sie {0} Bilder in das ausgewählte Verzeichnis {1} kopieren", Me), UcPictureListview.CheckedItems.Count, _DestDir), vbYesNo) = MsgBoxResult.Yes Then
                                        If Not ClsGlobal.DirectoryExists(_DestDir) Then
                                            Try
                                                ' The flag is set only around creating and
                                                ' announcing the new folder, and the Finally always
                                                ' resets it, even when creation fails.
                                                ClsGlobal.blnGetAllOnAddFolder = True
                                                System.IO.Directory.CreateDirectory(_DestDir)
                                                ClsGlobal.RaiseFolderAdded(Me, _DestDir)
                                                ClsGlobal.DoEvents()
                                            Catch ex As Exception
                                                MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            Finally
                                                ClsGlobal.blnGetAllOnAddFolder = False
                                            End Try
                                        End If

                                        _DestDir = ClsGlobal.CorrectDir(_DestDir)

                                        If UcPictureListview.CheckedItems.Count > 0 Then
                                            gStatusProgressbar.Minimum = 0
                                            gStatusProgressbar.Maximum = UcPictureListview.CheckedItems.Count
                                            gStatusProgressbar.Value = 0

                                            lng = 0
                                            gStatus = "frmImport.ImportPicturesFromCamera Copy Files"
                                            ' Each item's Name is used as the full source file
                                            ' path; only its file name is kept at the target.
                                            For Each objItem As System.Windows.Forms.ListViewItem In UcPictureListview.CheckedItems
                                                Try
                                                    ' The bar is advanced per file while below Maximum,
                                                    ' so with 3 checked items it shows 1, 2, 3.
                                                    If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then
                                                        gStatusProgressbar.Minimum = 0
                                                        gStatusProgressbar.Maximum = UcPictureListview.CheckedItems.Count
                                                        lng = lng + 1
                                                        gStatusProgressbar.Value = lng
                                                        gStatusProgressbar.Visible = True
                                                    End If

                                                    SetStatusLabel(GetLang("copying", "kopiere", Me) & " " & objItem.Name)

                                                    ' Copy is called without overwrite, so an existing
                                                    ' file of the same name throws. The error is shown
                                                    ' for that file only and the loop goes on.
                                                    System.IO.File.Copy(objItem.Name, System.IO.Path.Combine(_DestDir, System.IO.Path.GetFileName(objItem.Name)))
                                                Catch ex As Exception
                                                    MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                End Try
                                                ' Lets the UI repaint and the status label update
                                                ' between files.
                                                ClsGlobal.DoEvents()
                                            Next
                                            ' Hands the target back through the ByRef parameter
                                            ' only on this path.
                                            DestDir = _DestDir
                                            gStatusProgressbar.Visible = False
                                        End If
                                    End If
                                Else
                                    ' Same steps as the copy branch, but the source files are
                                    ' moved, so they leave the camera folder.
                                    If MsgBox(String.Format(GetLang("MoveFilesFromCamera", "Möchten Sie {0} Bilder in das ausgewählte Verzeichnis {1} verschieben", Me), UcPictureListview.CheckedItems.Count, _DestDir), vbYesNo) = MsgBoxResult.Yes Then
                                        If Not ClsGlobal.DirectoryExists(_DestDir) Then
                                            Try
                                                ClsGlobal.blnGetAllOnAddFolder = True
                                                System.IO.Directory.CreateDirectory(_DestDir)
                                                ClsGlobal.RaiseFolderAdded(Me, _DestDir)
                                                ClsGlobal.DoEvents()
                                            Catch ex As Exception
                                                MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            Finally
                                                ClsGlobal.blnGetAllOnAddFolder = False
                                            End Try
                                        End If

                                        _DestDir = ClsGlobal.CorrectDir(_DestDir)

                                        gStatusProgressbar.Minimum = 0
                                        gStatusProgressbar.Maximum = UcPictureListview.CheckedItems.Count
                                        gStatusProgressbar.Value = 0

                                        lng = 0
                                        gStatus = "frmImport.ImportPicturesFromCamera Move Files"
                                        For Each objItem As System.Windows.Forms.ListViewItem In UcPictureListview.CheckedItems
                                            Try
                                                If gStatusProgressbar.Maximum > gStatusProgressbar.Value Then
                                                    gStatusProgressbar.Minimum = 0
                                                    gStatusProgressbar.Maximum = UcPictureListview.CheckedItems.Count
                                                    lng = lng + 1
                                                    gStatusProgressbar.Value = lng
                                                    gStatusProgressbar.Visible = True
                                                End If

                                                SetStatusLabel(GetLang("moving", "verschiebe", Me) & " " & objItem.Name)

                                                ' A failed move, for example when the target name
                                                ' already exists, is reported per file and the
                                                ' source file stays in place.
                                                System.IO.File.Move(objItem.Name, System.IO.Path.Combine(_DestDir, System.IO.Path.GetFileName(objItem.Name)))
                                            Catch ex As Exception
                                                MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            End Try
                                            ClsGlobal.DoEvents()
                                        Next
                                        DestDir = _DestDir
                                        gStatusProgressbar.Visible = False
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    ElseIf UcPictureListview.CheckedItems.Count = 0 Then
                        MsgBox(GetLang("NoPicturesFound", "Keine Bilder gefunden!", Me))
                        ' With nothing checked, the main form's scan command is offered as the
                        ' alternative, if its menu entry is enabled.
                        If _frmMain.mnuWIAScan.Enabled Then
                            _frmMain.mnuWIAScan_Click(Me, Nothing)
                        End If
                    End If
                    ImportPicturesFromCamera = True
                Else
                    ImportPicturesFromCamera = False
                End If

                ' Saved whether the dialog ended with OK or not, so the next import starts from
                ' the last path shown.
                ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "ImportDir", txtPath.Text)
                ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmImportBounds", Me.Bounds.ToString)
            End With
        Catch ex As Exception
            HandleError(ex, "frmImport.ImportPicturesFromCamera")
        End Try
    End Function
#End Region

#Region "Private Methods"
    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

    End Sub

    ''' <summary>
    ''' Zeigt einen Dialog zum Auswählen des Pfades an
    ''' </summary>
    ''' <param name="sender">kann null sein, falls dies manuell aufgerufen wird</param>
    ''' <param name="e">kann null sein, falls dies manuell aufgerufen wird</param>
    ''' <remarks></remarks>
    Private Sub btnSelPath_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSelPath.Click
        ' Browsing starts at the current path or, if it is empty, at My Pictures.
        fbDlg.SelectedPath = If(Not String.IsNullOrEmpty(txtPath.Text), txtPath.Text, Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
        If fbDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtPath.Text = fbDlg.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Fügt alle Dateien in den Unterverzeichnissen (rekursiv) zur Collection hinzu
    ''' </summary>
    ''' <param name="path">Ordner in dem gesucht wird</param>
    ''' <param name="Col">Collection</param>
    ''' <remarks></remarks>
    Private Sub AddFilesToCol(ByVal path As String, ByRef Col As System.Collections.Specialized.StringCollection)
        gStatus = "frmImport.AddFilesToCol Start"
        Dim strDir As String
        ' Only files inside subdirectories, at any depth, are collected; files lying directly in
        ' the top folder passed in are not added.
        For Each strDir In System.IO.Directory.GetDirectories(path)
            gStatus = "frmImport.AddFilesToCol Adding Dir:" & strDir
            Col.AddRange(IO.Directory.GetFiles(strDir))
            AddFilesToCol(strDir, Col)
        Next
    End Sub

    Private Sub btnSelFolder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSelFolder.Click
        If String.IsNullOrEmpty(txtPath.Text) Then txtPath.Text = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
        ' Browsing starts at the currently proposed full target.
        fbDlg.SelectedPath = IO.Path.Combine(txtPath.Text, txtFolder.Text)
        If fbDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' A selection under the current path keeps the path and stores the rest as the folder.
            ' For example, with C:\Pics, choosing C:\Pics\Trip\Day1 gives Trip\Day1. Otherwise the
            ' selection is split into its parent and name, so D:\Other\X gives D:\Other and X.
            If fbDlg.SelectedPath.IndexOf(txtPath.Text) <> -1 Then
                txtFolder.Text = fbDlg.SelectedPath.Substring(txtPath.Text.Length).TrimStart(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            Else
                txtPath.Text = IO.Path.GetDirectoryName(fbDlg.SelectedPath)
                txtFolder.Text = IO.Path.GetFileName(fbDlg.SelectedPath)
            End If
        End If
    End Sub

    Private Sub frmImport_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not _Initialized Then init()
    End Sub

    Friend Sub init()
        If _Initialized Then Exit Sub
        _Initialized = True

        Initlang()

        UcPictureListview.StatusLabel = StatusLabel
        ' The list view reports its progress and status through this form's own status strip
        ' controls.
        UcPictureListview.StatusProgressbar = New ClsGlobal.NonErrorToolStripProgressBar(ProgressBar)

        UcPictureListview.Application = My.Application
    End Sub

    Private Sub frmImport_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' Mono's ShowDialog disables a form that was shown modeless before, as ImportPicturesFromCamera does.
        If Me.Visible Then Me.Enabled = True
    End Sub

    Private Sub frmImport_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Resize can fire before the designer has created the status controls, hence the checks.
        If Not StatusStrip Is Nothing AndAlso Not StatusLabel Is Nothing AndAlso Not ProgressBar Is Nothing Then
            ' The label takes half the strip and the bar the rest less 30 pixels. A width of 400
            ' gives 200 and 170; with 40, the bar keeps 20 because it is not over 30.
            StatusLabel.Width = StatusStrip.ClientSize.Width \ 2
            ProgressBar.Width = StatusStrip.ClientSize.Width - StatusLabel.Width
            If ProgressBar.Width > 30 Then
                ProgressBar.Width = ProgressBar.Width - 30
            End If
            ProgressBar.Visible = True
            ProgressBar.AutoSize = False
        End If
    End Sub

    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        ' An empty argument keeps the current language and only reapplies it.
        If Not Language = "" Then ClsGlobal.Language(True) = Language
        ClsGlobal.InitLang(Me)
        ' Deutsch uses BrabeTro.chm. Any other language is inserted before the extension, so
        ' English gives BrabeTroEnglish.chm.
        Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language(True) = "Deutsch", ".", ClsGlobal.Language(True) & ".") & "chm"
    End Sub

    Private Sub mnuCheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCheckAll.Click
        UcPictureListview.CheckAll()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click

    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        UcPictureListview.blnESC = True
    End Sub

    Private Sub txtPath_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPath.KeyPress
        blnPathEdited = True
    End Sub


    ''' <summary>
    ''' blnPathEdited is never reset, so after the first keypress every later validation normalizes
    ''' the path. A path set by the browse dialog or from settings is left as it is until a key is
    ''' typed.
    ''' </summary>
    Private Sub txtPath_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtPath.Validating
        If blnPathEdited Then
            txtPath.Text = ClsGlobal.CorrectDir(txtPath.Text)
        End If
    End Sub

#End Region
End Class
