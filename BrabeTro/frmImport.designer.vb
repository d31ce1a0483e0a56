<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImport
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkDelSource = New System.Windows.Forms.CheckBox()
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnSelFolder = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtFolder = New System.Windows.Forms.TextBox()
        Me.btnSelPath = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtPath = New System.Windows.Forms.TextBox()
        Me.fbDlg = New System.Windows.Forms.FolderBrowserDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuCheckAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.Help = New System.Windows.Forms.HelpProvider()
        Me.UcPictureListview = New PictureListView.ucPictureListview()
        Me.Panel1.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Controls.Add(Me.chkDelSource)
        Me.Panel1.Controls.Add(Me.StatusStrip)
        Me.Panel1.Controls.Add(Me.btnOK)
        Me.Panel1.Controls.Add(Me.btnSelFolder)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.txtFolder)
        Me.Panel1.Controls.Add(Me.btnSelPath)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.txtPath)
        Me.Panel1.Location = New System.Drawing.Point(0, 428)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(853, 74)
        Me.Panel1.TabIndex = 1
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(732, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(47, 39)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "X"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkDelSource
        '
        Me.chkDelSource.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkDelSource.AutoSize = True
        Me.chkDelSource.Location = New System.Drawing.Point(574, 22)
        Me.chkDelSource.Name = "chkDelSource"
        Me.chkDelSource.Size = New System.Drawing.Size(152, 17)
        Me.chkDelSource.TabIndex = 9
        Me.chkDelSource.Text = "Bilder von Kamera löschen"
        Me.chkDelSource.UseVisualStyleBackColor = True
        '
        'StatusStrip
        '
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel, Me.ProgressBar})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 52)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(853, 22)
        Me.StatusStrip.TabIndex = 8
        Me.StatusStrip.Text = "StatusStrip1"
        '
        'StatusLabel
        '
        Me.StatusLabel.AutoSize = False
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(0, 17)
        Me.StatusLabel.Text = "Photo Printer"
        '
        'ProgressBar
        '
        Me.ProgressBar.AutoSize = False
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(100, 16)
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(794, 8)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(47, 39)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnSelFolder
        '
        Me.btnSelFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSelFolder.Location = New System.Drawing.Point(506, 19)
        Me.btnSelFolder.Name = "btnSelFolder"
        Me.btnSelFolder.Size = New System.Drawing.Size(47, 19)
        Me.btnSelFolder.TabIndex = 5
        Me.btnSelFolder.Text = "Sel"
        Me.btnSelFolder.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(336, 2)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(39, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Ordner"
        '
        'txtFolder
        '
        Me.txtFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFolder.Location = New System.Drawing.Point(339, 18)
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.Size = New System.Drawing.Size(161, 20)
        Me.txtFolder.TabIndex = 3
        '
        'btnSelPath
        '
        Me.btnSelPath.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSelPath.Location = New System.Drawing.Point(214, 20)
        Me.btnSelPath.Name = "btnSelPath"
        Me.btnSelPath.Size = New System.Drawing.Size(47, 19)
        Me.btnSelPath.TabIndex = 2
        Me.btnSelPath.Text = "Sel"
        Me.btnSelPath.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Pfad"
        '
        'txtPath
        '
        Me.txtPath.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtPath.Location = New System.Drawing.Point(3, 20)
        Me.txtPath.Name = "txtPath"
        Me.txtPath.Size = New System.Drawing.Size(205, 20)
        Me.txtPath.TabIndex = 0
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCheckAll})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(853, 24)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnuCheckAll
        '
        Me.mnuCheckAll.Name = "mnuCheckAll"
        Me.mnuCheckAll.Size = New System.Drawing.Size(92, 20)
        Me.mnuCheckAll.Text = "&Alles abhaken"
        '
        'UcPictureListview
        '
        Me.UcPictureListview.AllowDrop = True
        Me.UcPictureListview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UcPictureListview.Application = Nothing
        Me.UcPictureListview.blnCheckRawItems = False
        Me.UcPictureListview.blnDontGetPicturesOnScroll = False
        Me.UcPictureListview.blnESC = False
        Me.UcPictureListview.blnIsSorting = False
        Me.UcPictureListview.Cancel = False
        Me.UcPictureListview.CheckRawItem = False
        Me.UcPictureListview.DontGetPicturesOnScroll = False
        Me.UcPictureListview.FileMulti = False
        Me.UcPictureListview.FolderPreview = False
        Me.UcPictureListview.LabelEdit = True
        Me.UcPictureListview.LoadPicsOnScroll = False
        Me.UcPictureListview.LoadSystemHiddenTemporary = False
        Me.UcPictureListview.Location = New System.Drawing.Point(0, 27)
        Me.UcPictureListview.MaxThreads = 0
        Me.UcPictureListview.MultiThread = False
        Me.UcPictureListview.Name = "UcPictureListview"
        Me.UcPictureListview.Number = False
        Me.UcPictureListview.NumberCount = 0
        Me.UcPictureListview.path = Nothing
        Me.UcPictureListview.RawCommand = Nothing
        Me.UcPictureListview.RawExtension = Nothing
        Me.UcPictureListview.RawFastCommand = Nothing
        Me.UcPictureListview.RawProgram = Nothing
        Me.UcPictureListview.SaveRawThumbs = False
        Me.UcPictureListview.Scroll = CType(0, Short)
        Me.UcPictureListview.SelImagePath = Nothing
        Me.UcPictureListview.ShowItemToolTips = True
        Me.UcPictureListview.ShowRaw = False
        Me.UcPictureListview.ShowSubFolders = False
        Me.UcPictureListview.Size = New System.Drawing.Size(853, 401)
        Me.UcPictureListview.StatusProgressbar = Nothing
        Me.UcPictureListview.TabIndex = 0
        Me.UcPictureListview.ThumbsFast = False
        Me.UcPictureListview.ThumbSize = 150
        Me.UcPictureListview.UseCompatibleStateImageBehavior = False
        '
        'frmImport
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(853, 502)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.UcPictureListview)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Help.SetHelpKeyword(Me, "index.htm#1_1_3__Von_Kamera_holen")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmImport"
        Me.Help.SetShowHelp(Me, True)
        Me.Text = "frmImport"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents UcPictureListview As PictureListView.ucPictureListview
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtPath As System.Windows.Forms.TextBox
    Friend WithEvents btnSelPath As System.Windows.Forms.Button
    Friend WithEvents fbDlg As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents StatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ProgressBar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents chkDelSource As System.Windows.Forms.CheckBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuCheckAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnSelFolder As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Help As System.Windows.Forms.HelpProvider
End Class
