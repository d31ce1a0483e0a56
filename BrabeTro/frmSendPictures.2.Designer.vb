<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSendPictures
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

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tbarPicSize = New System.Windows.Forms.TrackBar
        Me.gbSizes = New System.Windows.Forms.GroupBox
        Me.rbCustom = New System.Windows.Forms.RadioButton
        Me.rbOriginal = New System.Windows.Forms.RadioButton
        Me.rb640 = New System.Windows.Forms.RadioButton
        Me.rb800 = New System.Windows.Forms.RadioButton
        Me.rb1024 = New System.Windows.Forms.RadioButton
        Me.btnSend = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.Label6 = New System.Windows.Forms.Label
        Me.nudCompression = New System.Windows.Forms.NumericUpDown
        Me.tbCompr = New System.Windows.Forms.TrackBar
        Me.Help = New System.Windows.Forms.HelpProvider
        CType(Me.tbarPicSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbSizes.SuspendLayout()
        CType(Me.nudCompression, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbCompr, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tbarPicSize
        '
        Me.tbarPicSize.Location = New System.Drawing.Point(12, 57)
        Me.tbarPicSize.Name = "tbarPicSize"
        Me.tbarPicSize.Size = New System.Drawing.Size(333, 45)
        Me.tbarPicSize.TabIndex = 0
        Me.tbarPicSize.TickFrequency = 100
        '
        'gbSizes
        '
        Me.gbSizes.Controls.Add(Me.rbCustom)
        Me.gbSizes.Controls.Add(Me.rbOriginal)
        Me.gbSizes.Controls.Add(Me.rb640)
        Me.gbSizes.Controls.Add(Me.rb800)
        Me.gbSizes.Controls.Add(Me.rb1024)
        Me.gbSizes.Location = New System.Drawing.Point(12, 4)
        Me.gbSizes.Name = "gbSizes"
        Me.gbSizes.Size = New System.Drawing.Size(333, 47)
        Me.gbSizes.TabIndex = 2
        Me.gbSizes.TabStop = False
        Me.gbSizes.Text = "Größe"
        '
        'rbCustom
        '
        Me.rbCustom.AutoSize = True
        Me.rbCustom.Location = New System.Drawing.Point(235, 19)
        Me.rbCustom.Name = "rbCustom"
        Me.rbCustom.Size = New System.Drawing.Size(60, 17)
        Me.rbCustom.TabIndex = 9
        Me.rbCustom.TabStop = True
        Me.rbCustom.Text = "Custom"
        Me.rbCustom.UseVisualStyleBackColor = True
        '
        'rbOriginal
        '
        Me.rbOriginal.AutoSize = True
        Me.rbOriginal.Location = New System.Drawing.Point(169, 19)
        Me.rbOriginal.Name = "rbOriginal"
        Me.rbOriginal.Size = New System.Drawing.Size(60, 17)
        Me.rbOriginal.TabIndex = 8
        Me.rbOriginal.TabStop = True
        Me.rbOriginal.Text = "Original"
        Me.rbOriginal.UseVisualStyleBackColor = True
        '
        'rb640
        '
        Me.rb640.AutoSize = True
        Me.rb640.Location = New System.Drawing.Point(120, 19)
        Me.rb640.Name = "rb640"
        Me.rb640.Size = New System.Drawing.Size(43, 17)
        Me.rb640.TabIndex = 7
        Me.rb640.TabStop = True
        Me.rb640.Text = "640"
        Me.rb640.UseVisualStyleBackColor = True
        '
        'rb800
        '
        Me.rb800.AutoSize = True
        Me.rb800.Location = New System.Drawing.Point(74, 19)
        Me.rb800.Name = "rb800"
        Me.rb800.Size = New System.Drawing.Size(43, 17)
        Me.rb800.TabIndex = 6
        Me.rb800.TabStop = True
        Me.rb800.Text = "800"
        Me.rb800.UseVisualStyleBackColor = True
        '
        'rb1024
        '
        Me.rb1024.AutoSize = True
        Me.rb1024.Location = New System.Drawing.Point(19, 19)
        Me.rb1024.Name = "rb1024"
        Me.rb1024.Size = New System.Drawing.Size(49, 17)
        Me.rb1024.TabIndex = 5
        Me.rb1024.TabStop = True
        Me.rb1024.Text = "1024"
        Me.rb1024.UseVisualStyleBackColor = True
        '
        'btnSend
        '
        Me.btnSend.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnSend.Location = New System.Drawing.Point(240, 228)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(103, 25)
        Me.btnSend.TabIndex = 3
        Me.btnSend.Text = "Senden"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(122, 228)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(103, 25)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(62, 102)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(90, 13)
        Me.Label6.TabIndex = 28
        Me.Label6.Text = "JPG-Kompression"
        '
        'nudCompression
        '
        Me.nudCompression.Location = New System.Drawing.Point(248, 118)
        Me.nudCompression.Name = "nudCompression"
        Me.nudCompression.Size = New System.Drawing.Size(48, 20)
        Me.nudCompression.TabIndex = 27
        '
        'tbCompr
        '
        Me.tbCompr.Location = New System.Drawing.Point(59, 118)
        Me.tbCompr.Maximum = 100
        Me.tbCompr.Name = "tbCompr"
        Me.tbCompr.Size = New System.Drawing.Size(183, 45)
        Me.tbCompr.TabIndex = 26
        Me.tbCompr.TickFrequency = 10
        Me.tbCompr.Value = 95
        '
        'Help
        '
        '
        'frmSendPictures
        '
        Me.AcceptButton = Me.btnSend
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(355, 265)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.nudCompression)
        Me.Controls.Add(Me.tbCompr)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.gbSizes)
        Me.Controls.Add(Me.tbarPicSize)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = True
        Me.Help.SetHelpKeyword(Me, "#1_2_8_Senden")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.MaximizeBox = False
        Me.Name = "frmSendPictures"
        Me.Help.SetShowHelp(Me, True)
        Me.Text = "frmSendPictures"
        CType(Me.tbarPicSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbSizes.ResumeLayout(False)
        Me.gbSizes.PerformLayout()
        CType(Me.nudCompression, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbCompr, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
