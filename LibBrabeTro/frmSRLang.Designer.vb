<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSRLang
	Inherits System.Windows.Forms.Form
#Region "Vom Windows Form-Designer generierter Code "
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Wird vom Windows Form-Designer benötigt.
	Private components As System.ComponentModel.IContainer
	Public WithEvents btnCancel As System.Windows.Forms.Button
	Public WithEvents btnSR As System.Windows.Forms.Button
	Public WithEvents txtreplace As System.Windows.Forms.TextBox
	Public WithEvents txtSearch As System.Windows.Forms.TextBox
	Public WithEvents _Label1_1 As System.Windows.Forms.Label
	Public WithEvents _Label1_0 As System.Windows.Forms.Label
	'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
	'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
	'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Me.btnCancel = New System.Windows.Forms.Button()
    Me.btnSR = New System.Windows.Forms.Button()
    Me.txtreplace = New System.Windows.Forms.TextBox()
    Me.txtSearch = New System.Windows.Forms.TextBox()
    Me._Label1_1 = New System.Windows.Forms.Label()
    Me._Label1_0 = New System.Windows.Forms.Label()
    Me.Help = New System.Windows.Forms.HelpProvider()
    Me.chkOptionCompare = New System.Windows.Forms.CheckBox()
    Me.chkHoleWord = New System.Windows.Forms.CheckBox()
    Me.chkRegEx = New System.Windows.Forms.CheckBox()
    Me.mnuMain = New System.Windows.Forms.MenuStrip()
    Me.mnuReplace = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuReplaceOn = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuReplaceOff = New System.Windows.Forms.ToolStripMenuItem()
    Me.btnSRAll = New System.Windows.Forms.Button()
    Me.btnSearch = New System.Windows.Forms.Button()
    Me.sStripSR = New System.Windows.Forms.StatusStrip()
    Me.sLBLSR = New System.Windows.Forms.ToolStripStatusLabel()
    Me.tslbl1 = New System.Windows.Forms.ToolStripStatusLabel()
    Me.tspb1 = New System.Windows.Forms.ToolStripProgressBar()
    Me.cmnuRegExSearch = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.cmnuRegExReplace = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.btnShowRegExSearch = New System.Windows.Forms.Button()
    Me.btnShowRegExReplace = New System.Windows.Forms.Button()
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.mnuMain.SuspendLayout()
    Me.sStripSR.SuspendLayout()
    Me.SuspendLayout()
    '
    'btnCancel
    '
    Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
    Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
    Me.btnCancel.Location = New System.Drawing.Point(275, 169)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.btnCancel.Size = New System.Drawing.Size(106, 25)
    Me.btnCancel.TabIndex = 9
    Me.btnCancel.Text = "Schließen"
    Me.btnCancel.UseVisualStyleBackColor = False
    '
    'btnSR
    '
    Me.btnSR.BackColor = System.Drawing.SystemColors.Control
    Me.btnSR.Cursor = System.Windows.Forms.Cursors.Default
    Me.btnSR.ForeColor = System.Drawing.SystemColors.ControlText
    Me.btnSR.Location = New System.Drawing.Point(275, 107)
    Me.btnSR.Name = "btnSR"
    Me.btnSR.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.btnSR.Size = New System.Drawing.Size(106, 25)
    Me.btnSR.TabIndex = 7
    Me.btnSR.Text = "Ersetzen"
    Me.btnSR.UseVisualStyleBackColor = False
    '
    'txtreplace
    '
    Me.txtreplace.AcceptsReturn = True
    Me.txtreplace.BackColor = System.Drawing.SystemColors.Window
    Me.txtreplace.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.txtreplace.ForeColor = System.Drawing.SystemColors.WindowText
    Me.txtreplace.Location = New System.Drawing.Point(12, 101)
    Me.txtreplace.MaxLength = 0
    Me.txtreplace.Name = "txtreplace"
    Me.txtreplace.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.txtreplace.Size = New System.Drawing.Size(232, 20)
    Me.txtreplace.TabIndex = 1
    '
    'txtSearch
    '
    Me.txtSearch.AcceptsReturn = True
    Me.txtSearch.BackColor = System.Drawing.SystemColors.Window
    Me.txtSearch.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.txtSearch.ForeColor = System.Drawing.SystemColors.WindowText
    Me.txtSearch.Location = New System.Drawing.Point(12, 61)
    Me.txtSearch.MaxLength = 0
    Me.txtSearch.Name = "txtSearch"
    Me.txtSearch.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.txtSearch.Size = New System.Drawing.Size(232, 20)
    Me.txtSearch.TabIndex = 0
    '
    '_Label1_1
    '
    Me._Label1_1.BackColor = System.Drawing.SystemColors.Control
    Me._Label1_1.Cursor = System.Windows.Forms.Cursors.Default
    Me._Label1_1.ForeColor = System.Drawing.SystemColors.ControlText
    Me._Label1_1.Location = New System.Drawing.Point(12, 85)
    Me._Label1_1.Name = "_Label1_1"
    Me._Label1_1.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me._Label1_1.Size = New System.Drawing.Size(153, 17)
    Me._Label1_1.TabIndex = 13
    Me._Label1_1.Text = "Ersetzen durch"
    '
    '_Label1_0
    '
    Me._Label1_0.BackColor = System.Drawing.SystemColors.Control
    Me._Label1_0.Cursor = System.Windows.Forms.Cursors.Default
    Me._Label1_0.ForeColor = System.Drawing.SystemColors.ControlText
    Me._Label1_0.Location = New System.Drawing.Point(12, 42)
    Me._Label1_0.Name = "_Label1_0"
    Me._Label1_0.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me._Label1_0.Size = New System.Drawing.Size(153, 17)
    Me._Label1_0.TabIndex = 12
    Me._Label1_0.Text = "Suchen"
    '
    'Help
    '
    Me.Help.HelpNamespace = "PhotoPrinter.chm"
    '
    'chkOptionCompare
    '
    Me.chkOptionCompare.AutoSize = True
    Me.chkOptionCompare.Location = New System.Drawing.Point(12, 131)
    Me.chkOptionCompare.Name = "chkOptionCompare"
    Me.chkOptionCompare.Size = New System.Drawing.Size(199, 17)
    Me.chkOptionCompare.TabIndex = 2
    Me.chkOptionCompare.Text = "Groß- und Kleinschreibung beachten"
    Me.chkOptionCompare.UseVisualStyleBackColor = True
    '
    'chkHoleWord
    '
    Me.chkHoleWord.AutoSize = True
    Me.chkHoleWord.Location = New System.Drawing.Point(12, 154)
    Me.chkHoleWord.Name = "chkHoleWord"
    Me.chkHoleWord.Size = New System.Drawing.Size(124, 17)
    Me.chkHoleWord.TabIndex = 3
    Me.chkHoleWord.Text = "ganzes Wort suchen"
    Me.chkHoleWord.UseVisualStyleBackColor = True
    '
    'chkRegEx
    '
    Me.chkRegEx.AutoSize = True
    Me.chkRegEx.Location = New System.Drawing.Point(12, 177)
    Me.chkRegEx.Name = "chkRegEx"
    Me.chkRegEx.Size = New System.Drawing.Size(116, 17)
    Me.chkRegEx.TabIndex = 4
    Me.chkRegEx.Text = "regular expressions"
    Me.chkRegEx.UseVisualStyleBackColor = True
    '
    'mnuMain
    '
    Me.mnuMain.BackColor = System.Drawing.SystemColors.InactiveCaptionText
    Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuReplace})
    Me.mnuMain.Location = New System.Drawing.Point(0, 0)
    Me.mnuMain.Name = "mnuMain"
    Me.mnuMain.Size = New System.Drawing.Size(393, 24)
    Me.mnuMain.TabIndex = 5
    Me.mnuMain.Text = "MenuStrip1"
    '
    'mnuReplace
    '
    Me.mnuReplace.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
    Me.mnuReplace.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuReplaceOn, Me.mnuReplaceOff})
    Me.mnuReplace.Name = "mnuReplace"
    Me.mnuReplace.Size = New System.Drawing.Size(61, 20)
    Me.mnuReplace.Text = "Ersetzen"
    '
    'mnuReplaceOn
    '
    Me.mnuReplaceOn.CheckOnClick = True
    Me.mnuReplaceOn.Name = "mnuReplaceOn"
    Me.mnuReplaceOn.Size = New System.Drawing.Size(102, 22)
    Me.mnuReplaceOn.Text = "Ein"
    '
    'mnuReplaceOff
    '
    Me.mnuReplaceOff.CheckOnClick = True
    Me.mnuReplaceOff.Name = "mnuReplaceOff"
    Me.mnuReplaceOff.Size = New System.Drawing.Size(102, 22)
    Me.mnuReplaceOff.Text = "aus"
    '
    'btnSRAll
    '
    Me.btnSRAll.BackColor = System.Drawing.SystemColors.Control
    Me.btnSRAll.Cursor = System.Windows.Forms.Cursors.Default
    Me.btnSRAll.ForeColor = System.Drawing.SystemColors.ControlText
    Me.btnSRAll.Location = New System.Drawing.Point(275, 138)
    Me.btnSRAll.Name = "btnSRAll"
    Me.btnSRAll.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.btnSRAll.Size = New System.Drawing.Size(106, 25)
    Me.btnSRAll.TabIndex = 8
    Me.btnSRAll.Text = "Alle ersetzen"
    Me.btnSRAll.UseVisualStyleBackColor = False
    '
    'btnSearch
    '
    Me.btnSearch.BackColor = System.Drawing.SystemColors.Control
    Me.btnSearch.Cursor = System.Windows.Forms.Cursors.Default
    Me.btnSearch.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnSearch.ForeColor = System.Drawing.SystemColors.ControlText
    Me.btnSearch.Location = New System.Drawing.Point(275, 61)
    Me.btnSearch.Name = "btnSearch"
    Me.btnSearch.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.btnSearch.Size = New System.Drawing.Size(106, 25)
    Me.btnSearch.TabIndex = 6
    Me.btnSearch.Text = "Suchen"
    Me.btnSearch.UseVisualStyleBackColor = False
    '
    'sStripSR
    '
    Me.sStripSR.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sLBLSR, Me.tslbl1, Me.tspb1})
    Me.sStripSR.Location = New System.Drawing.Point(0, 205)
    Me.sStripSR.Name = "sStripSR"
    Me.sStripSR.Size = New System.Drawing.Size(393, 22)
    Me.sStripSR.TabIndex = 14
    Me.sStripSR.Text = "StatusStrip1"
    '
    'sLBLSR
    '
    Me.sLBLSR.Name = "sLBLSR"
    Me.sLBLSR.Size = New System.Drawing.Size(0, 17)
    '
    'tslbl1
    '
    Me.tslbl1.AutoSize = False
    Me.tslbl1.Name = "tslbl1"
    Me.tslbl1.Size = New System.Drawing.Size(256, 17)
    Me.tslbl1.Spring = True
    Me.tslbl1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'tspb1
    '
    Me.tspb1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
    Me.tspb1.Name = "tspb1"
    Me.tspb1.Size = New System.Drawing.Size(120, 16)
    '
    'cmnuRegExSearch
    '
    Me.cmnuRegExSearch.Name = "cmnuRegExSearch"
    Me.cmnuRegExSearch.Size = New System.Drawing.Size(61, 4)
    '
    'cmnuRegExReplace
    '
    Me.cmnuRegExReplace.Name = "cmnuRegExSearch"
    Me.cmnuRegExReplace.Size = New System.Drawing.Size(61, 4)
    '
    'btnShowRegExSearch
    '
    Me.btnShowRegExSearch.Location = New System.Drawing.Point(247, 61)
    Me.btnShowRegExSearch.Name = "btnShowRegExSearch"
    Me.btnShowRegExSearch.Size = New System.Drawing.Size(22, 20)
    Me.btnShowRegExSearch.TabIndex = 10
    Me.btnShowRegExSearch.Text = ">"
    Me.btnShowRegExSearch.UseVisualStyleBackColor = True
    '
    'btnShowRegExReplace
    '
    Me.btnShowRegExReplace.Location = New System.Drawing.Point(247, 101)
    Me.btnShowRegExReplace.Name = "btnShowRegExReplace"
    Me.btnShowRegExReplace.Size = New System.Drawing.Size(22, 20)
    Me.btnShowRegExReplace.TabIndex = 11
    Me.btnShowRegExReplace.Text = ">"
    Me.btnShowRegExReplace.UseVisualStyleBackColor = True
    '
    'frmSRLang
    '
    Me.AcceptButton = Me.btnSearch
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.SystemColors.Control
    Me.CancelButton = Me.btnCancel
    Me.ClientSize = New System.Drawing.Size(393, 227)
    Me.Controls.Add(Me.btnShowRegExReplace)
    Me.Controls.Add(Me.btnShowRegExSearch)
    Me.Controls.Add(Me.sStripSR)
    Me.Controls.Add(Me.btnSearch)
    Me.Controls.Add(Me.btnSRAll)
    Me.Controls.Add(Me.chkRegEx)
    Me.Controls.Add(Me.chkHoleWord)
    Me.Controls.Add(Me.chkOptionCompare)
    Me.Controls.Add(Me.btnCancel)
    Me.Controls.Add(Me.btnSR)
    Me.Controls.Add(Me.txtreplace)
    Me.Controls.Add(Me._Label1_1)
    Me.Controls.Add(Me._Label1_0)
    Me.Controls.Add(Me.mnuMain)
    Me.Controls.Add(Me.txtSearch)
    Me.Cursor = System.Windows.Forms.Cursors.Default
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.Help.SetHelpKeyword(Me, "index.htm#1_1_9_Sprachdatei_importieren__Sprachdatei_editieren")
    Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
    Me.Help.SetHelpString(Me, "")
    Me.Location = New System.Drawing.Point(4, 19)
    Me.MainMenuStrip = Me.mnuMain
    Me.Name = "frmSRLang"
    Me.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.Help.SetShowHelp(Me, True)
    Me.Text = "Search&Replace"
    Me.mnuMain.ResumeLayout(False)
    Me.mnuMain.PerformLayout()
    Me.sStripSR.ResumeLayout(False)
    Me.sStripSR.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
		Friend WithEvents Help As System.Windows.Forms.HelpProvider
		Friend WithEvents chkOptionCompare As System.Windows.Forms.CheckBox
		Friend WithEvents chkHoleWord As System.Windows.Forms.CheckBox
		Friend WithEvents chkRegEx As System.Windows.Forms.CheckBox
		Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
		Friend WithEvents mnuReplace As System.Windows.Forms.ToolStripMenuItem
		Public WithEvents btnSRAll As System.Windows.Forms.Button
		Public WithEvents btnSearch As System.Windows.Forms.Button
		Friend WithEvents mnuReplaceOn As System.Windows.Forms.ToolStripMenuItem
		Friend WithEvents mnuReplaceOff As System.Windows.Forms.ToolStripMenuItem
		Friend WithEvents sStripSR As System.Windows.Forms.StatusStrip
		Friend WithEvents sLBLSR As System.Windows.Forms.ToolStripStatusLabel
		Friend WithEvents tslbl1 As System.Windows.Forms.ToolStripStatusLabel
		Friend WithEvents tspb1 As System.Windows.Forms.ToolStripProgressBar
		Friend WithEvents cmnuRegExSearch As System.Windows.Forms.ContextMenuStrip
		Friend WithEvents cmnuRegExReplace As System.Windows.Forms.ContextMenuStrip
		Friend WithEvents btnShowRegExSearch As System.Windows.Forms.Button
		Friend WithEvents btnShowRegExReplace As System.Windows.Forms.Button
		Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
#End Region 
End Class
