<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEdit
	Inherits System.Windows.Forms.Form

	'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
		Me.lblBrightness = New System.Windows.Forms.Label()
		Me.tbarBrightness = New System.Windows.Forms.TrackBar()
		Me.lblContrast = New System.Windows.Forms.Label()
		Me.tbarContrast = New System.Windows.Forms.TrackBar()
		Me.lblGamma = New System.Windows.Forms.Label()
		Me.tbarGamma = New System.Windows.Forms.TrackBar()
		Me.lblRed = New System.Windows.Forms.Label()
		Me.tbarRed = New System.Windows.Forms.TrackBar()
		Me.lblGreen = New System.Windows.Forms.Label()
		Me.tbarGreen = New System.Windows.Forms.TrackBar()
		Me.lblBlue = New System.Windows.Forms.Label()
		Me.tbarBlue = New System.Windows.Forms.TrackBar()
		Me.chkAuto = New System.Windows.Forms.CheckBox()
		Me.btnHist = New System.Windows.Forms.Button()
		Me.btnReset = New System.Windows.Forms.Button()
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.btnOK = New System.Windows.Forms.Button()
		Me.Help = New System.Windows.Forms.HelpProvider()
		Me.pBox = New UCPBox()
		CType(Me.tbarBrightness, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.tbarContrast, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.tbarGamma, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.tbarRed, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.tbarGreen, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.tbarBlue, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'lblBrightness
		'
		Me.lblBrightness.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblBrightness.AutoSize = True
		Me.lblBrightness.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblBrightness.Location = New System.Drawing.Point(10, 430)
		Me.lblBrightness.Name = "lblBrightness"
		Me.lblBrightness.TabIndex = 1
		Me.lblBrightness.Text = "Helligkeit"
		'
		'tbarBrightness
		'
		Me.tbarBrightness.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.tbarBrightness.LargeChange = 10
		Me.tbarBrightness.Location = New System.Drawing.Point(90, 420)
		Me.tbarBrightness.Maximum = 100
		Me.tbarBrightness.Minimum = -100
		Me.tbarBrightness.Name = "tbarBrightness"
		Me.tbarBrightness.Size = New System.Drawing.Size(130, 45)
		Me.tbarBrightness.TabIndex = 2
		Me.tbarBrightness.TickFrequency = 10
		Me.tbarBrightness.Value = 0
		'
		'lblContrast
		'
		Me.lblContrast.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblContrast.AutoSize = True
		Me.lblContrast.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblContrast.Location = New System.Drawing.Point(230, 430)
		Me.lblContrast.Name = "lblContrast"
		Me.lblContrast.TabIndex = 3
		Me.lblContrast.Text = "Kontrast"
		'
		'tbarContrast
		'
		Me.tbarContrast.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.tbarContrast.LargeChange = 10
		Me.tbarContrast.Location = New System.Drawing.Point(300, 420)
		Me.tbarContrast.Maximum = 100
		Me.tbarContrast.Minimum = -100
		Me.tbarContrast.Name = "tbarContrast"
		Me.tbarContrast.Size = New System.Drawing.Size(130, 45)
		Me.tbarContrast.TabIndex = 4
		Me.tbarContrast.TickFrequency = 10
		Me.tbarContrast.Value = 0
		'
		'lblGamma
		'
		Me.lblGamma.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblGamma.AutoSize = True
		Me.lblGamma.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblGamma.Location = New System.Drawing.Point(440, 430)
		Me.lblGamma.Name = "lblGamma"
		Me.lblGamma.TabIndex = 5
		Me.lblGamma.Text = "Gamma"
		'
		'tbarGamma
		'
		Me.tbarGamma.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.tbarGamma.LargeChange = 10
		Me.tbarGamma.Location = New System.Drawing.Point(500, 420)
		Me.tbarGamma.Maximum = 50
		Me.tbarGamma.Minimum = 1
		Me.tbarGamma.Name = "tbarGamma"
		Me.tbarGamma.Size = New System.Drawing.Size(130, 45)
		Me.tbarGamma.TabIndex = 6
		Me.tbarGamma.TickFrequency = 10
		Me.tbarGamma.Value = 10
		'
		'lblRed
		'
		Me.lblRed.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblRed.AutoSize = True
		Me.lblRed.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblRed.Location = New System.Drawing.Point(10, 480)
		Me.lblRed.Name = "lblRed"
		Me.lblRed.TabIndex = 7
		Me.lblRed.Text = "Rot"
		'
		'tbarRed
		'
		Me.tbarRed.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.tbarRed.LargeChange = 10
		Me.tbarRed.Location = New System.Drawing.Point(90, 470)
		Me.tbarRed.Maximum = 100
		Me.tbarRed.Minimum = -100
		Me.tbarRed.Name = "tbarRed"
		Me.tbarRed.Size = New System.Drawing.Size(130, 45)
		Me.tbarRed.TabIndex = 8
		Me.tbarRed.TickFrequency = 10
		Me.tbarRed.Value = 0
		'
		'lblGreen
		'
		Me.lblGreen.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblGreen.AutoSize = True
		Me.lblGreen.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblGreen.Location = New System.Drawing.Point(230, 480)
		Me.lblGreen.Name = "lblGreen"
		Me.lblGreen.TabIndex = 9
		Me.lblGreen.Text = "Grün"
		'
		'tbarGreen
		'
		Me.tbarGreen.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.tbarGreen.LargeChange = 10
		Me.tbarGreen.Location = New System.Drawing.Point(300, 470)
		Me.tbarGreen.Maximum = 100
		Me.tbarGreen.Minimum = -100
		Me.tbarGreen.Name = "tbarGreen"
		Me.tbarGreen.Size = New System.Drawing.Size(130, 45)
		Me.tbarGreen.TabIndex = 10
		Me.tbarGreen.TickFrequency = 10
		Me.tbarGreen.Value = 0
		'
		'lblBlue
		'
		Me.lblBlue.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblBlue.AutoSize = True
		Me.lblBlue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblBlue.Location = New System.Drawing.Point(440, 480)
		Me.lblBlue.Name = "lblBlue"
		Me.lblBlue.TabIndex = 11
		Me.lblBlue.Text = "Blau"
		'
		'tbarBlue
		'
		Me.tbarBlue.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.tbarBlue.LargeChange = 10
		Me.tbarBlue.Location = New System.Drawing.Point(500, 470)
		Me.tbarBlue.Maximum = 100
		Me.tbarBlue.Minimum = -100
		Me.tbarBlue.Name = "tbarBlue"
		Me.tbarBlue.Size = New System.Drawing.Size(130, 45)
		Me.tbarBlue.TabIndex = 12
		Me.tbarBlue.TickFrequency = 10
		Me.tbarBlue.Value = 0
		'
		'chkAuto
		'
		Me.chkAuto.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.chkAuto.AutoSize = True
		Me.chkAuto.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkAuto.Location = New System.Drawing.Point(10, 526)
		Me.chkAuto.Name = "chkAuto"
		Me.chkAuto.TabIndex = 13
		Me.chkAuto.Text = "Auto"
		Me.chkAuto.UseVisualStyleBackColor = True
		'
		'btnHist
		'
		Me.btnHist.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.btnHist.Location = New System.Drawing.Point(120, 523)
		Me.btnHist.Name = "btnHist"
		Me.btnHist.Size = New System.Drawing.Size(85, 22)
		Me.btnHist.TabIndex = 14
		Me.btnHist.Text = "Histogramm"
		Me.btnHist.UseVisualStyleBackColor = True
		'
		'btnReset
		'
		Me.btnReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.btnReset.Location = New System.Drawing.Point(283, 523)
		Me.btnReset.Name = "btnReset"
		Me.btnReset.Size = New System.Drawing.Size(60, 22)
		Me.btnReset.TabIndex = 15
		Me.btnReset.Text = "Reset"
		Me.btnReset.UseVisualStyleBackColor = True
		'
		'btnCancel
		'
		Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnCancel.Location = New System.Drawing.Point(514, 523)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(68, 25)
		Me.btnCancel.TabIndex = 16
		Me.btnCancel.Text = "Abbrechen"
		Me.btnCancel.UseVisualStyleBackColor = True
		'
		'btnOK
		'
		Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnOK.Location = New System.Drawing.Point(588, 523)
		Me.btnOK.Name = "btnOK"
		Me.btnOK.Size = New System.Drawing.Size(53, 25)
		Me.btnOK.TabIndex = 17
		Me.btnOK.Text = "OK"
		Me.btnOK.UseVisualStyleBackColor = True
		'
		'pBox
		'
		Me.pBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
						Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.pBox.Location = New System.Drawing.Point(13, 12)
		Me.pBox.Name = "pBox"
		Me.pBox.Size = New System.Drawing.Size(628, 400)
		Me.pBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
		Me.pBox.TabIndex = 0
		'
		'frmEdit
		'
		Me.AcceptButton = Me.btnOK
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.btnCancel
		Me.ClientSize = New System.Drawing.Size(653, 560)
		Me.Controls.Add(Me.pBox)
		Me.Controls.Add(Me.lblBrightness)
		Me.Controls.Add(Me.tbarBrightness)
		Me.Controls.Add(Me.lblContrast)
		Me.Controls.Add(Me.tbarContrast)
		Me.Controls.Add(Me.lblGamma)
		Me.Controls.Add(Me.tbarGamma)
		Me.Controls.Add(Me.lblRed)
		Me.Controls.Add(Me.tbarRed)
		Me.Controls.Add(Me.lblGreen)
		Me.Controls.Add(Me.tbarGreen)
		Me.Controls.Add(Me.lblBlue)
		Me.Controls.Add(Me.tbarBlue)
		Me.Controls.Add(Me.chkAuto)
		Me.Controls.Add(Me.btnHist)
		Me.Controls.Add(Me.btnReset)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.btnOK)
		Me.Help.SetHelpKeyword(Me, "index.htm#2_2_10_Bildbearbeitung")
		Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
		Me.Name = "frmEdit"
		Me.Help.SetShowHelp(Me, True)
		Me.Text = "Bildbearbeitung"
		CType(Me.tbarBrightness, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.tbarContrast, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.tbarGamma, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.tbarRed, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.tbarGreen, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.tbarBlue, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents lblBrightness As System.Windows.Forms.Label
	Friend WithEvents tbarBrightness As System.Windows.Forms.TrackBar
	Friend WithEvents lblContrast As System.Windows.Forms.Label
	Friend WithEvents tbarContrast As System.Windows.Forms.TrackBar
	Friend WithEvents lblGamma As System.Windows.Forms.Label
	Friend WithEvents tbarGamma As System.Windows.Forms.TrackBar
	Friend WithEvents lblRed As System.Windows.Forms.Label
	Friend WithEvents tbarRed As System.Windows.Forms.TrackBar
	Friend WithEvents lblGreen As System.Windows.Forms.Label
	Friend WithEvents tbarGreen As System.Windows.Forms.TrackBar
	Friend WithEvents lblBlue As System.Windows.Forms.Label
	Friend WithEvents tbarBlue As System.Windows.Forms.TrackBar
	Friend WithEvents chkAuto As System.Windows.Forms.CheckBox
	Friend WithEvents btnHist As System.Windows.Forms.Button
	Friend WithEvents btnReset As System.Windows.Forms.Button
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents btnOK As System.Windows.Forms.Button
	Friend WithEvents Help As System.Windows.Forms.HelpProvider
	Friend WithEvents pBox As clsZoomPictureBox.UCPBox
End Class
