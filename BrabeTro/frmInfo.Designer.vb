<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInfo
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		Text1.Text = "Willkommen bei GALVAZO Photo Printer, dem benutzerfreundlichen Programm zum drucken und editieren von Bildern." & vbNewLine & "Ich übernehme keinerlei Gewährleistung für dieses Programm!" & vbNewLine & "Machen Sie regelmäßige Backups von wichtigen Daten und Bildern!" & vbNewLine & "Dieses Programm ist Freeware und darf frei kopiert werden," & vbNewLine
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents Text1 As System.Windows.Forms.Label
	Public WithEvents Bezeichnung1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInfo))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.Label1 = New System.Windows.Forms.Label
		Me.Text1 = New System.Windows.Forms.Label
		Me.Bezeichnung1 = New System.Windows.Forms.Label
		Me.lblVersion = New System.Windows.Forms.Label
		Me.Panel1 = New System.Windows.Forms.Panel
		Me.chkAutoPlay = New System.Windows.Forms.CheckBox
		Me.ChkAddLink = New System.Windows.Forms.CheckBox
		Me.chkSendTo = New System.Windows.Forms.CheckBox
		Me.chkShellExt = New System.Windows.Forms.CheckBox
		Me.llblSykpe = New System.Windows.Forms.LinkLabel
		Me.btnDonate = New System.Windows.Forms.Button
		Me.optLangGerman = New System.Windows.Forms.RadioButton
		Me.optLangEnglish = New System.Windows.Forms.RadioButton
		Me._cmdHome_1 = New System.Windows.Forms.Button
		Me._cmdHome_0 = New System.Windows.Forms.Button
		Me.Befehl1 = New System.Windows.Forms.Button
		Me.Help = New System.Windows.Forms.HelpProvider
		Me.Panel1.SuspendLayout()
		Me.SuspendLayout()
		'
		'Label1
		'
		Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
		Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.Color.Red
		Me.Label1.Location = New System.Drawing.Point(23, 79)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(546, 13)
		Me.Label1.TabIndex = 15
		Me.Label1.Text = "ICQ: 12345678 MSN: messenger@mail.example Yahoo/Jabber: Photo_Helper AIM: photoh" & _
			"elper "
		Me.ToolTip1.SetToolTip(Me.Label1, "Instant Messenger Support")
		'
		'Text1
		'
		Me.Text1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.Text1.BackColor = System.Drawing.Color.Transparent
		Me.Text1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Text1.ForeColor = System.Drawing.Color.Blue
		Me.Text1.Location = New System.Drawing.Point(33, 119)
		Me.Text1.Name = "Text1"
		Me.Text1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text1.Size = New System.Drawing.Size(521, 163)
		Me.Text1.TabIndex = 2
		Me.Text1.Text = "Info file is missing!"
		Me.Text1.TextAlign = System.Drawing.ContentAlignment.TopCenter
		'
		'Bezeichnung1
		'
		Me.Bezeichnung1.Anchor = System.Windows.Forms.AnchorStyles.Top
		Me.Bezeichnung1.AutoSize = True
		Me.Bezeichnung1.BackColor = System.Drawing.Color.Transparent
		Me.Bezeichnung1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Bezeichnung1.Font = New System.Drawing.Font("Arial", 27.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Bezeichnung1.ForeColor = System.Drawing.Color.Red
		Me.Bezeichnung1.Location = New System.Drawing.Point(129, 9)
		Me.Bezeichnung1.Name = "Bezeichnung1"
		Me.Bezeichnung1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Bezeichnung1.Size = New System.Drawing.Size(331, 43)
		Me.Bezeichnung1.TabIndex = 1
		Me.Bezeichnung1.Text = "GALVAZO Photo Printer"
		Me.Bezeichnung1.TextAlign = System.Drawing.ContentAlignment.TopCenter
		'
		'lblVersion
		'
		Me.lblVersion.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblVersion.AutoSize = True
		Me.lblVersion.BackColor = System.Drawing.Color.Transparent
		Me.lblVersion.CausesValidation = False
		Me.lblVersion.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblVersion.Font = New System.Drawing.Font("Arial", 15.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblVersion.ForeColor = System.Drawing.Color.Red
		Me.lblVersion.Location = New System.Drawing.Point(83, 66)
		Me.lblVersion.Name = "lblVersion"
		Me.lblVersion.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblVersion.Size = New System.Drawing.Size(0, 24)
		Me.lblVersion.TabIndex = 7
		Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.TopCenter
		'
		'Panel1
		'
		Me.Panel1.BackColor = System.Drawing.Color.Transparent
		Me.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
		Me.Panel1.Controls.Add(Me.chkAutoPlay)
		Me.Panel1.Controls.Add(Me.ChkAddLink)
		Me.Panel1.Controls.Add(Me.chkSendTo)
		Me.Panel1.Controls.Add(Me.chkShellExt)
		Me.Panel1.Controls.Add(Me.llblSykpe)
		Me.Panel1.Controls.Add(Me.btnDonate)
		Me.Panel1.Controls.Add(Me.Label1)
		Me.Panel1.Controls.Add(Me.optLangGerman)
		Me.Panel1.Controls.Add(Me.optLangEnglish)
		Me.Panel1.Controls.Add(Me._cmdHome_1)
		Me.Panel1.Controls.Add(Me._cmdHome_0)
		Me.Panel1.Controls.Add(Me.Befehl1)
		Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.Panel1.ForeColor = System.Drawing.Color.Black
		Me.Panel1.Location = New System.Drawing.Point(0, 285)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(591, 122)
		Me.Panel1.TabIndex = 10
		'
		'chkAutoPlay
		'
		Me.chkAutoPlay.AccessibleDescription = ""
		Me.chkAutoPlay.AutoSize = True
		Me.chkAutoPlay.Location = New System.Drawing.Point(408, 28)
		Me.chkAutoPlay.Name = "chkAutoPlay"
		Me.chkAutoPlay.Size = New System.Drawing.Size(110, 17)
		Me.chkAutoPlay.TabIndex = 21
		Me.chkAutoPlay.Tag = "False"
		Me.chkAutoPlay.Text = "Register AutoPlay"
		Me.chkAutoPlay.UseVisualStyleBackColor = True
		'
		'ChkAddLink
		'
		Me.ChkAddLink.AccessibleDescription = ""
		Me.ChkAddLink.AutoSize = True
		Me.ChkAddLink.Location = New System.Drawing.Point(408, 9)
		Me.ChkAddLink.Name = "ChkAddLink"
		Me.ChkAddLink.Size = New System.Drawing.Size(107, 17)
		Me.ChkAddLink.TabIndex = 20
		Me.ChkAddLink.Tag = "False"
		Me.ChkAddLink.Text = "Link auf Desktop"
		Me.ChkAddLink.UseVisualStyleBackColor = True
		'
		'chkSendTo
		'
		Me.chkSendTo.AccessibleDescription = ""
		Me.chkSendTo.AutoSize = True
		Me.chkSendTo.Location = New System.Drawing.Point(21, 28)
		Me.chkSendTo.Name = "chkSendTo"
		Me.chkSendTo.Size = New System.Drawing.Size(109, 17)
		Me.chkSendTo.TabIndex = 19
		Me.chkSendTo.Tag = "False"
		Me.chkSendTo.Text = "Register Send To"
		Me.chkSendTo.UseVisualStyleBackColor = True
		'
		'chkShellExt
		'
		Me.chkShellExt.AccessibleDescription = ""
		Me.chkShellExt.AutoSize = True
		Me.chkShellExt.Location = New System.Drawing.Point(21, 9)
		Me.chkShellExt.Name = "chkShellExt"
		Me.chkShellExt.Size = New System.Drawing.Size(140, 17)
		Me.chkShellExt.TabIndex = 18
		Me.chkShellExt.Tag = "False"
		Me.chkShellExt.Text = "Register Shell Extension"
		Me.chkShellExt.UseVisualStyleBackColor = True
		'
		'llblSykpe
		'
		Me.llblSykpe.AutoSize = True
		Me.llblSykpe.Location = New System.Drawing.Point(231, 97)
		Me.llblSykpe.Name = "llblSykpe"
		Me.llblSykpe.Size = New System.Drawing.Size(120, 13)
		Me.llblSykpe.TabIndex = 17
		Me.llblSykpe.TabStop = True
		Me.llblSykpe.Text = "skype://photo_helper"
		'
		'btnDonate
		'
		Me.btnDonate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnDonate.BackColor = System.Drawing.SystemColors.Control
		Me.btnDonate.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnDonate.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnDonate.Location = New System.Drawing.Point(210, 49)
		Me.btnDonate.Name = "btnDonate"
		Me.btnDonate.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnDonate.Size = New System.Drawing.Size(171, 25)
		Me.btnDonate.TabIndex = 16
		Me.btnDonate.Tag = "1"
		Me.btnDonate.Text = "Spenden"
		Me.btnDonate.UseVisualStyleBackColor = False
		'
		'optLangGerman
		'
		Me.optLangGerman.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.optLangGerman.AutoSize = True
		Me.optLangGerman.BackColor = System.Drawing.Color.Transparent
		Me.optLangGerman.Location = New System.Drawing.Point(408, 95)
		Me.optLangGerman.Name = "optLangGerman"
		Me.optLangGerman.Size = New System.Drawing.Size(65, 17)
		Me.optLangGerman.TabIndex = 14
		Me.optLangGerman.TabStop = True
		Me.optLangGerman.Tag = "Deutsch"
		Me.optLangGerman.Text = "Deutsch"
		Me.optLangGerman.UseVisualStyleBackColor = False
		'
		'optLangEnglish
		'
		Me.optLangEnglish.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.optLangEnglish.AutoSize = True
		Me.optLangEnglish.BackColor = System.Drawing.Color.Transparent
		Me.optLangEnglish.Location = New System.Drawing.Point(108, 95)
		Me.optLangEnglish.Name = "optLangEnglish"
		Me.optLangEnglish.Size = New System.Drawing.Size(59, 17)
		Me.optLangEnglish.TabIndex = 13
		Me.optLangEnglish.TabStop = True
		Me.optLangEnglish.Tag = "English"
		Me.optLangEnglish.Text = "English"
		Me.optLangEnglish.UseVisualStyleBackColor = False
		'
		'_cmdHome_1
		'
		Me._cmdHome_1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._cmdHome_1.BackColor = System.Drawing.SystemColors.Control
		Me._cmdHome_1.Cursor = System.Windows.Forms.Cursors.Default
		Me._cmdHome_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me._cmdHome_1.Location = New System.Drawing.Point(408, 51)
		Me._cmdHome_1.Name = "_cmdHome_1"
		Me._cmdHome_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._cmdHome_1.Size = New System.Drawing.Size(171, 25)
		Me._cmdHome_1.TabIndex = 12
		Me._cmdHome_1.Tag = "1"
		Me._cmdHome_1.Text = "E-Mail"
		Me._cmdHome_1.UseVisualStyleBackColor = False
		'
		'_cmdHome_0
		'
		Me._cmdHome_0.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me._cmdHome_0.BackColor = System.Drawing.SystemColors.Control
		Me._cmdHome_0.Cursor = System.Windows.Forms.Cursors.Default
		Me._cmdHome_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me._cmdHome_0.Location = New System.Drawing.Point(12, 51)
		Me._cmdHome_0.Name = "_cmdHome_0"
		Me._cmdHome_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._cmdHome_0.Size = New System.Drawing.Size(171, 25)
		Me._cmdHome_0.TabIndex = 11
		Me._cmdHome_0.Tag = "0"
		Me._cmdHome_0.Text = "Homepage"
		Me._cmdHome_0.UseVisualStyleBackColor = False
		'
		'Befehl1
		'
		Me.Befehl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Befehl1.BackColor = System.Drawing.SystemColors.Control
		Me.Befehl1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Befehl1.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Befehl1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Befehl1.Location = New System.Drawing.Point(187, 4)
		Me.Befehl1.Name = "Befehl1"
		Me.Befehl1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Befehl1.Size = New System.Drawing.Size(211, 41)
		Me.Befehl1.TabIndex = 10
		Me.Befehl1.Text = "Weiter"
		Me.Befehl1.UseVisualStyleBackColor = False
		'
		'frmInfo
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
		Me.AutoValidate = System.Windows.Forms.AutoValidate.Disable
		Me.BackColor = System.Drawing.Color.Black
		Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
		Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
		Me.CausesValidation = False
		Me.ClientSize = New System.Drawing.Size(591, 407)
		Me.ControlBox = False
		Me.Controls.Add(Me.lblVersion)
		Me.Controls.Add(Me.Text1)
		Me.Controls.Add(Me.Bezeichnung1)
		Me.Controls.Add(Me.Panel1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.DoubleBuffered = True
		Me.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Help.SetHelpKeyword(Me, "index.htm#1.6_Hilfe")
		Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(148, 129)
		Me.Name = "frmInfo"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Help.SetShowHelp(Me, True)
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "frmInfo"
		Me.Panel1.ResumeLayout(False)
		Me.Panel1.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Public WithEvents lblVersion As System.Windows.Forms.Label
	Friend WithEvents Panel1 As System.Windows.Forms.Panel
	Friend WithEvents optLangGerman As System.Windows.Forms.RadioButton
	Friend WithEvents optLangEnglish As System.Windows.Forms.RadioButton
	Public WithEvents _cmdHome_1 As System.Windows.Forms.Button
	Public WithEvents _cmdHome_0 As System.Windows.Forms.Button
	Public WithEvents Befehl1 As System.Windows.Forms.Button
	Friend WithEvents Help As System.Windows.Forms.HelpProvider
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents btnDonate As System.Windows.Forms.Button
	Friend WithEvents llblSykpe As System.Windows.Forms.LinkLabel
	Friend WithEvents chkSendTo As System.Windows.Forms.CheckBox
	Friend WithEvents chkShellExt As System.Windows.Forms.CheckBox
	Friend WithEvents ChkAddLink As System.Windows.Forms.CheckBox
	Friend WithEvents chkAutoPlay As System.Windows.Forms.CheckBox
#End Region
End Class
