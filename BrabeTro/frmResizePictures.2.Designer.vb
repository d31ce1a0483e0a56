<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmResizePictures
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tbarPicSize = New System.Windows.Forms.TrackBar()
        Me.gbSizes = New System.Windows.Forms.GroupBox()
        Me.rbCustom = New System.Windows.Forms.RadioButton()
        Me.rbOriginal = New System.Windows.Forms.RadioButton()
        Me.rb640 = New System.Windows.Forms.RadioButton()
        Me.rb800 = New System.Windows.Forms.RadioButton()
        Me.rb1024 = New System.Windows.Forms.RadioButton()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.nudCompression = New System.Windows.Forms.NumericUpDown()
        Me.tbCompr = New System.Windows.Forms.TrackBar()
        Me.optOverwrite = New System.Windows.Forms.RadioButton()
        Me.optNewName = New System.Windows.Forms.RadioButton()
        Me.PNLoptResize = New System.Windows.Forms.Panel()
        Me.optFolder = New System.Windows.Forms.RadioButton()
        Me.txtRename = New System.Windows.Forms.TextBox()
        Me.txtFolder = New System.Windows.Forms.TextBox()
        Me.btnSelFolder = New System.Windows.Forms.Button()
        Me.fbdlg = New System.Windows.Forms.FolderBrowserDialog()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Help = New System.Windows.Forms.HelpProvider()
        Me.chkRecursiv = New System.Windows.Forms.CheckBox()
        Me.optClipboard = New System.Windows.Forms.RadioButton()
        CType(Me.tbarPicSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbSizes.SuspendLayout()
        CType(Me.nudCompression, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbCompr, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PNLoptResize.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbarPicSize
        '
        Me.tbarPicSize.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbarPicSize.Location = New System.Drawing.Point(12, 57)
        Me.tbarPicSize.Name = "tbarPicSize"
        Me.tbarPicSize.Size = New System.Drawing.Size(393, 45)
        Me.tbarPicSize.TabIndex = 0
        Me.tbarPicSize.TickFrequency = 100
        '
        'gbSizes
        '
        Me.gbSizes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbSizes.Controls.Add(Me.rbCustom)
        Me.gbSizes.Controls.Add(Me.rbOriginal)
        Me.gbSizes.Controls.Add(Me.rb640)
        Me.gbSizes.Controls.Add(Me.rb800)
        Me.gbSizes.Controls.Add(Me.rb1024)
        Me.gbSizes.Location = New System.Drawing.Point(12, 4)
        Me.gbSizes.Name = "gbSizes"
        Me.gbSizes.Size = New System.Drawing.Size(392, 47)
        Me.gbSizes.TabIndex = 2
        Me.gbSizes.TabStop = False
        Me.gbSizes.Text = "Größe"
        '
        'rbCustom
        '
        Me.rbCustom.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.rbCustom.AutoSize = True
        Me.rbCustom.Location = New System.Drawing.Point(287, 19)
        Me.rbCustom.Name = "rbCustom"
        Me.rbCustom.Size = New System.Drawing.Size(60, 17)
        Me.rbCustom.TabIndex = 9
        Me.rbCustom.TabStop = True
        Me.rbCustom.Text = "Custom"
        Me.rbCustom.UseVisualStyleBackColor = True
        '
        'rbOriginal
        '
        Me.rbOriginal.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.rbOriginal.AutoSize = True
        Me.rbOriginal.Location = New System.Drawing.Point(221, 19)
        Me.rbOriginal.Name = "rbOriginal"
        Me.rbOriginal.Size = New System.Drawing.Size(60, 17)
        Me.rbOriginal.TabIndex = 8
        Me.rbOriginal.TabStop = True
        Me.rbOriginal.Text = "Original"
        Me.rbOriginal.UseVisualStyleBackColor = True
        '
        'rb640
        '
        Me.rb640.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.rb640.AutoSize = True
        Me.rb640.Location = New System.Drawing.Point(166, 19)
        Me.rb640.Name = "rb640"
        Me.rb640.Size = New System.Drawing.Size(43, 17)
        Me.rb640.TabIndex = 7
        Me.rb640.TabStop = True
        Me.rb640.Text = "640"
        Me.rb640.UseVisualStyleBackColor = True
        '
        'rb800
        '
        Me.rb800.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.rb800.AutoSize = True
        Me.rb800.Location = New System.Drawing.Point(111, 19)
        Me.rb800.Name = "rb800"
        Me.rb800.Size = New System.Drawing.Size(43, 17)
        Me.rb800.TabIndex = 6
        Me.rb800.TabStop = True
        Me.rb800.Text = "800"
        Me.rb800.UseVisualStyleBackColor = True
        '
        'rb1024
        '
        Me.rb1024.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.rb1024.AutoSize = True
        Me.rb1024.Location = New System.Drawing.Point(46, 19)
        Me.rb1024.Name = "rb1024"
        Me.rb1024.Size = New System.Drawing.Size(49, 17)
        Me.rb1024.TabIndex = 5
        Me.rb1024.TabStop = True
        Me.rb1024.Text = "1024"
        Me.rb1024.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(300, 228)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(110, 25)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(152, 228)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(103, 25)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(61, 92)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(90, 13)
        Me.Label6.TabIndex = 28
        Me.Label6.Text = "JPG-Kompression"
        '
        'nudCompression
        '
        Me.nudCompression.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudCompression.Location = New System.Drawing.Point(307, 108)
        Me.nudCompression.Name = "nudCompression"
        Me.nudCompression.Size = New System.Drawing.Size(48, 20)
        Me.nudCompression.TabIndex = 27
        '
        'tbCompr
        '
        Me.tbCompr.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbCompr.Location = New System.Drawing.Point(58, 108)
        Me.tbCompr.Maximum = 100
        Me.tbCompr.Name = "tbCompr"
        Me.tbCompr.Size = New System.Drawing.Size(243, 45)
        Me.tbCompr.TabIndex = 26
        Me.tbCompr.TickFrequency = 10
        Me.tbCompr.Value = 95
        '
        'optOverwrite
        '
        Me.optOverwrite.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.optOverwrite.AutoSize = True
        Me.optOverwrite.Location = New System.Drawing.Point(7, 3)
        Me.optOverwrite.Name = "optOverwrite"
        Me.optOverwrite.Size = New System.Drawing.Size(92, 17)
        Me.optOverwrite.TabIndex = 0
        Me.optOverwrite.TabStop = True
        Me.optOverwrite.Text = "überschreiben"
        Me.optOverwrite.UseVisualStyleBackColor = True
        '
        'optNewName
        '
        Me.optNewName.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.optNewName.AutoSize = True
        Me.optNewName.Location = New System.Drawing.Point(105, 3)
        Me.optNewName.Name = "optNewName"
        Me.optNewName.Size = New System.Drawing.Size(85, 17)
        Me.optNewName.TabIndex = 1
        Me.optNewName.TabStop = True
        Me.optNewName.Text = "Neuer Name"
        Me.optNewName.UseVisualStyleBackColor = True
        '
        'PNLoptResize
        '
        Me.PNLoptResize.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PNLoptResize.Controls.Add(Me.optClipboard)
        Me.PNLoptResize.Controls.Add(Me.optFolder)
        Me.PNLoptResize.Controls.Add(Me.optNewName)
        Me.PNLoptResize.Controls.Add(Me.optOverwrite)
        Me.PNLoptResize.Location = New System.Drawing.Point(12, 148)
        Me.PNLoptResize.Name = "PNLoptResize"
        Me.PNLoptResize.Size = New System.Drawing.Size(390, 26)
        Me.PNLoptResize.TabIndex = 29
        '
        'optFolder
        '
        Me.optFolder.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.optFolder.AutoSize = True
        Me.optFolder.Location = New System.Drawing.Point(196, 3)
        Me.optFolder.Name = "optFolder"
        Me.optFolder.Size = New System.Drawing.Size(113, 17)
        Me.optFolder.TabIndex = 2
        Me.optFolder.TabStop = True
        Me.optFolder.Text = "in Ordner Kopieren"
        Me.optFolder.UseVisualStyleBackColor = True
        '
        'txtRename
        '
        Me.txtRename.Location = New System.Drawing.Point(12, 200)
        Me.txtRename.Name = "txtRename"
        Me.txtRename.Size = New System.Drawing.Size(100, 20)
        Me.txtRename.TabIndex = 30
        '
        'txtFolder
        '
        Me.txtFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFolder.Location = New System.Drawing.Point(125, 200)
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.Size = New System.Drawing.Size(230, 20)
        Me.txtFolder.TabIndex = 31
        '
        'btnSelFolder
        '
        Me.btnSelFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSelFolder.Location = New System.Drawing.Point(361, 200)
        Me.btnSelFolder.Name = "btnSelFolder"
        Me.btnSelFolder.Size = New System.Drawing.Size(49, 20)
        Me.btnSelFolder.TabIndex = 32
        Me.btnSelFolder.Text = "Sel"
        Me.btnSelFolder.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 184)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 13)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "Erweiterung"
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(122, 184)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(39, 13)
        Me.Label2.TabIndex = 34
        Me.Label2.Text = "Ordner"
        '
        'chkRecursiv
        '
        Me.chkRecursiv.AutoSize = True
        Me.chkRecursiv.Location = New System.Drawing.Point(15, 233)
        Me.chkRecursiv.Name = "chkRecursiv"
        Me.chkRecursiv.Size = New System.Drawing.Size(68, 17)
        Me.chkRecursiv.TabIndex = 35
        Me.chkRecursiv.Text = "Rekursiv"
        Me.chkRecursiv.UseVisualStyleBackColor = True
        '
        'optClipboard
        '
        Me.optClipboard.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.optClipboard.AutoSize = True
        Me.optClipboard.Location = New System.Drawing.Point(315, 3)
        Me.optClipboard.Name = "optClipboard"
        Me.optClipboard.Size = New System.Drawing.Size(67, 17)
        Me.optClipboard.TabIndex = 3
        Me.optClipboard.TabStop = True
        Me.optClipboard.Text = "&Kopieren"
        Me.optClipboard.UseVisualStyleBackColor = True
        '
        'frmResizePictures
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(423, 272)
        Me.Controls.Add(Me.chkRecursiv)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnSelFolder)
        Me.Controls.Add(Me.txtFolder)
        Me.Controls.Add(Me.txtRename)
        Me.Controls.Add(Me.PNLoptResize)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.nudCompression)
        Me.Controls.Add(Me.tbCompr)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.gbSizes)
        Me.Controls.Add(Me.tbarPicSize)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Help.SetHelpKeyword(Me, "index.htm#1_2_10_Grose_andern")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.MaximizeBox = False
        Me.Name = frmResizePictures.ClassName
        Me.Help.SetShowHelp(Me, True)
        Me.Text = frmResizePictures.ClassName
        CType(Me.tbarPicSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbSizes.ResumeLayout(False)
        Me.gbSizes.PerformLayout()
        CType(Me.nudCompression, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbCompr, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PNLoptResize.ResumeLayout(False)
        Me.PNLoptResize.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
