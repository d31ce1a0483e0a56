<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRemoveRedEyes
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
		Me.btnReset = New System.Windows.Forms.Button()
		Me.btnOK = New System.Windows.Forms.Button()
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.Help = New System.Windows.Forms.HelpProvider()
		Me.Label6 = New System.Windows.Forms.Label()
		Me.tbarThreshHold = New System.Windows.Forms.TrackBar()
		Me.btnRemove = New System.Windows.Forms.Button()
		Me.btnUndo = New System.Windows.Forms.Button()
		Me.pBox = New UCPBox()
		CType(Me.tbarThreshHold, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'btnReset
		'
		Me.btnReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.btnReset.Location = New System.Drawing.Point(283, 515)
		Me.btnReset.Name = "btnReset"
		Me.btnReset.Size = New System.Drawing.Size(60, 22)
		Me.btnReset.TabIndex = 5
		Me.btnReset.Text = "Reset"
		Me.btnReset.UseVisualStyleBackColor = True
		'
		'btnOK
		'
		Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnOK.Location = New System.Drawing.Point(588, 515)
		Me.btnOK.Name = "btnOK"
		Me.btnOK.Size = New System.Drawing.Size(53, 25)
		Me.btnOK.TabIndex = 6
		Me.btnOK.Text = "OK"
		Me.btnOK.UseVisualStyleBackColor = True
		'
		'btnCancel
		'
		Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnCancel.Location = New System.Drawing.Point(514, 515)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(68, 25)
		Me.btnCancel.TabIndex = 7
		Me.btnCancel.Text = "Abbrechen"
		Me.btnCancel.UseVisualStyleBackColor = True
		'
		'Label6
		'
		Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.Label6.AutoSize = True
		Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label6.Location = New System.Drawing.Point(10, 515)
		Me.Label6.Name = "Label6"
		Me.Label6.Size = New System.Drawing.Size(97, 13)
		Me.Label6.TabIndex = 17
		Me.Label6.Text = "Empfindlichkeit:"
		'
		'tbarThreshHold
		'
		Me.tbarThreshHold.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.tbarThreshHold.LargeChange = 10
		Me.tbarThreshHold.Location = New System.Drawing.Point(101, 505)
		Me.tbarThreshHold.Maximum = 30
		Me.tbarThreshHold.Name = "tbarThreshHold"
		Me.tbarThreshHold.Size = New System.Drawing.Size(165, 45)
		Me.tbarThreshHold.TabIndex = 16
		Me.tbarThreshHold.Value = 15
		'
		'btnRemove
		'
		Me.btnRemove.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.btnRemove.Enabled = False
		Me.btnRemove.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnRemove.Location = New System.Drawing.Point(349, 515)
		Me.btnRemove.Name = "btnRemove"
		Me.btnRemove.Size = New System.Drawing.Size(68, 22)
		Me.btnRemove.TabIndex = 20
		Me.btnRemove.Text = "Remove"
		Me.btnRemove.UseVisualStyleBackColor = True
		'
		'btnUndo
		'
		Me.btnUndo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.btnUndo.Enabled = False
		Me.btnUndo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnUndo.Location = New System.Drawing.Point(423, 515)
		Me.btnUndo.Name = "btnUndo"
		Me.btnUndo.Size = New System.Drawing.Size(85, 22)
		Me.btnUndo.TabIndex = 21
		Me.btnUndo.Text = "Rückgängig"
		Me.btnUndo.UseVisualStyleBackColor = True
		'
		'pBox
		'
		Me.pBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.pBox.Application = Nothing
		Me.pBox.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
		Me.pBox.Cursor = System.Windows.Forms.Cursors.Default
		Me.pBox.DrawCircle = False
		Me.pBox.FullScreenMode = False
		Me.pBox.Image = Nothing
		Me.pBox.Location = New System.Drawing.Point(13, 12)
		Me.pBox.Name = "pBox"
		Me.pBox.path = Nothing
		Me.pBox.PicCompression = 95
		Me.pBox.Scale = 1.0!
		Me.pBox.Size = New System.Drawing.Size(628, 487)
		Me.pBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
		Me.pBox.Stream = Nothing
		Me.pBox.TabIndex = 19
		Me.pBox.XYRelation = 0
		'
		'frmRemoveRedEyes
		'
		Me.AcceptButton = Me.btnOK
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.btnCancel
		Me.ClientSize = New System.Drawing.Size(653, 552)
		Me.Controls.Add(Me.btnUndo)
		Me.Controls.Add(Me.btnRemove)
		Me.Controls.Add(Me.pBox)
		Me.Controls.Add(Me.Label6)
		Me.Controls.Add(Me.tbarThreshHold)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.btnOK)
		Me.Controls.Add(Me.btnReset)
		Me.Help.SetHelpKeyword(Me, "index.htm#2_2_10_Bildbearbeitung")
		Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
		Me.Name = "frmRemoveRedEyes"
		Me.Help.SetShowHelp(Me, True)
		Me.Text = "frmEdit"
		CType(Me.tbarThreshHold, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents btnReset As System.Windows.Forms.Button
	Friend WithEvents btnOK As System.Windows.Forms.Button
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents Help As System.Windows.Forms.HelpProvider
	Friend WithEvents Label6 As System.Windows.Forms.Label
	Friend WithEvents tbarThreshHold As System.Windows.Forms.TrackBar
	Friend WithEvents pBox As clsZoomPictureBox.UCPBox
	Friend WithEvents btnRemove As System.Windows.Forms.Button
	Friend WithEvents btnUndo As System.Windows.Forms.Button
End Class
