<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings2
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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nudThumbs = New System.Windows.Forms.NumericUpDown()
        Me.label2 = New System.Windows.Forms.Label()
        Me.txtRAWExt = New System.Windows.Forms.TextBox()
        Me.txtRAWCommand = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtRAWProgram = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnSelProgr = New System.Windows.Forms.Button()
        Me.txtRawConvert = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rbtnSlow = New System.Windows.Forms.RadioButton()
        Me.rbtnFast = New System.Windows.Forms.RadioButton()
        Me.chkShowPicturesScroll = New System.Windows.Forms.CheckBox()
        Me.chkShowRaw = New System.Windows.Forms.CheckBox()
        Me.chkSaveRawThumbs = New System.Windows.Forms.CheckBox()
        Me.tbCompr = New System.Windows.Forms.TrackBar()
        Me.nudCompression = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtRawFastCommand = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.chkPromptToSaveChanges = New System.Windows.Forms.CheckBox()
        Me.Help = New System.Windows.Forms.HelpProvider()
        Me.chkUseEmbeddedColorProfile = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.nudAutoCorrectThreshhold = New System.Windows.Forms.NumericUpDown()
        Me.tbAutoCorrectThreshhold = New System.Windows.Forms.TrackBar()
        Me.chkFolderPreview = New System.Windows.Forms.CheckBox()
        Me.chkSimpleMapi = New System.Windows.Forms.CheckBox()
        Me.chkSendTo = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.nudThumbs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.tbCompr, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudCompression, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudAutoCorrectThreshhold, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbAutoCorrectThreshhold, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(277, 367)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Abbrechen"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 44)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 13)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Thumbnail Größe"
        '
        'nudThumbs
        '
        Me.nudThumbs.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudThumbs.Location = New System.Drawing.Point(12, 60)
        Me.nudThumbs.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudThumbs.Minimum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudThumbs.Name = "nudThumbs"
        Me.nudThumbs.Size = New System.Drawing.Size(47, 20)
        Me.nudThumbs.TabIndex = 8
        Me.nudThumbs.Value = New Decimal(New Integer() {50, 0, 0, 0})
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(103, 44)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(92, 13)
        Me.label2.TabIndex = 9
        Me.label2.Text = "RAW-Erweiterung"
        '
        'txtRAWExt
        '
        Me.txtRAWExt.Location = New System.Drawing.Point(106, 60)
        Me.txtRAWExt.Name = "txtRAWExt"
        Me.txtRAWExt.Size = New System.Drawing.Size(89, 20)
        Me.txtRAWExt.TabIndex = 10
        Me.txtRAWExt.Text = ".arw"
        '
        'txtRAWCommand
        '
        Me.txtRAWCommand.Location = New System.Drawing.Point(12, 107)
        Me.txtRAWCommand.Name = "txtRAWCommand"
        Me.txtRAWCommand.Size = New System.Drawing.Size(417, 20)
        Me.txtRAWCommand.TabIndex = 12
        Me.txtRAWCommand.Text = "--wb=camera --base-curve=camera --curve=linear --exposure=auto --size=$Size --out" & _
            "-type=jpeg --output=$Thumb $RAWFiles"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 91)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(119, 13)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "RAW-Thumb-Command"
        '
        'txtRAWProgram
        '
        Me.txtRAWProgram.Location = New System.Drawing.Point(219, 60)
        Me.txtRAWProgram.Name = "txtRAWProgram"
        Me.txtRAWProgram.Size = New System.Drawing.Size(141, 20)
        Me.txtRAWProgram.TabIndex = 14
        Me.txtRAWProgram.Text = "ufraw-batch"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(216, 44)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(83, 13)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "RAW-Programm"
        '
        'btnSelProgr
        '
        Me.btnSelProgr.Location = New System.Drawing.Point(366, 60)
        Me.btnSelProgr.Name = "btnSelProgr"
        Me.btnSelProgr.Size = New System.Drawing.Size(63, 19)
        Me.btnSelProgr.TabIndex = 15
        Me.btnSelProgr.Text = "Auswahl"
        Me.btnSelProgr.UseVisualStyleBackColor = True
        '
        'txtRawConvert
        '
        Me.txtRawConvert.Location = New System.Drawing.Point(12, 195)
        Me.txtRawConvert.Name = "txtRawConvert"
        Me.txtRawConvert.Size = New System.Drawing.Size(417, 20)
        Me.txtRawConvert.TabIndex = 17
        Me.txtRawConvert.Text = "--wb=camera --base-curve=camera --curve=linear --exposure=auto --out-type=jpeg --" & _
            "output=$Thumb $RAWFiles"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 179)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(123, 13)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "RAW-Convert-Command"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbtnSlow)
        Me.GroupBox1.Controls.Add(Me.rbtnFast)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 226)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(229, 37)
        Me.GroupBox1.TabIndex = 19
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Thumbnails"
        '
        'rbtnSlow
        '
        Me.rbtnSlow.AutoSize = True
        Me.rbtnSlow.Location = New System.Drawing.Point(6, 14)
        Me.rbtnSlow.Name = "rbtnSlow"
        Me.rbtnSlow.Size = New System.Drawing.Size(133, 17)
        Me.rbtnSlow.TabIndex = 20
        Me.rbtnSlow.TabStop = True
        Me.rbtnSlow.Text = "langsam(hohe Qualität)"
        Me.rbtnSlow.UseVisualStyleBackColor = True
        '
        'rbtnFast
        '
        Me.rbtnFast.AutoSize = True
        Me.rbtnFast.Location = New System.Drawing.Point(165, 14)
        Me.rbtnFast.Name = "rbtnFast"
        Me.rbtnFast.Size = New System.Drawing.Size(58, 17)
        Me.rbtnFast.TabIndex = 19
        Me.rbtnFast.TabStop = True
        Me.rbtnFast.Text = "schnell"
        Me.rbtnFast.UseVisualStyleBackColor = True
        '
        'chkShowPicturesScroll
        '
        Me.chkShowPicturesScroll.AutoSize = True
        Me.chkShowPicturesScroll.Location = New System.Drawing.Point(258, 232)
        Me.chkShowPicturesScroll.Name = "chkShowPicturesScroll"
        Me.chkShowPicturesScroll.Size = New System.Drawing.Size(162, 17)
        Me.chkShowPicturesScroll.TabIndex = 20
        Me.chkShowPicturesScroll.Text = "Bilder beim scrollen anzeigen"
        Me.chkShowPicturesScroll.UseVisualStyleBackColor = True
        '
        'chkShowRaw
        '
        Me.chkShowRaw.AutoSize = True
        Me.chkShowRaw.Location = New System.Drawing.Point(12, 12)
        Me.chkShowRaw.Name = "chkShowRaw"
        Me.chkShowRaw.Size = New System.Drawing.Size(123, 17)
        Me.chkShowRaw.TabIndex = 21
        Me.chkShowRaw.Text = "Raw Bilder anzeigen"
        Me.chkShowRaw.UseVisualStyleBackColor = True
        '
        'chkSaveRawThumbs
        '
        Me.chkSaveRawThumbs.AutoSize = True
        Me.chkSaveRawThumbs.Location = New System.Drawing.Point(160, 12)
        Me.chkSaveRawThumbs.Name = "chkSaveRawThumbs"
        Me.chkSaveRawThumbs.Size = New System.Drawing.Size(195, 17)
        Me.chkSaveRawThumbs.TabIndex = 22
        Me.chkSaveRawThumbs.Text = "Raw Miniaturansichten abspeichern"
        Me.chkSaveRawThumbs.UseVisualStyleBackColor = True
        '
        'tbCompr
        '
        Me.tbCompr.Location = New System.Drawing.Point(12, 289)
        Me.tbCompr.Maximum = 100
        Me.tbCompr.Name = "tbCompr"
        Me.tbCompr.Size = New System.Drawing.Size(183, 45)
        Me.tbCompr.TabIndex = 23
        Me.tbCompr.TickFrequency = 10
        Me.tbCompr.Value = 95
        '
        'nudCompression
        '
        Me.nudCompression.Location = New System.Drawing.Point(201, 289)
        Me.nudCompression.Name = "nudCompression"
        Me.nudCompression.Size = New System.Drawing.Size(48, 20)
        Me.nudCompression.TabIndex = 24
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(15, 273)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(90, 13)
        Me.Label6.TabIndex = 25
        Me.Label6.Text = "JPG-Kompression"
        '
        'txtRawFastCommand
        '
        Me.txtRawFastCommand.Location = New System.Drawing.Point(12, 151)
        Me.txtRawFastCommand.Name = "txtRawFastCommand"
        Me.txtRawFastCommand.Size = New System.Drawing.Size(417, 20)
        Me.txtRawFastCommand.TabIndex = 27
        Me.txtRawFastCommand.Text = "--embedded-image --wb=camera --base-curve=camera --curve=linear --exposure=auto -" & _
            "-size=$Size --out-type=jpeg --output=$Thumb $RAWFiles"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 135)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(157, 13)
        Me.Label7.TabIndex = 26
        Me.Label7.Text = "RAW-Thumb-Schnell-Command"
        '
        'chkPromptToSaveChanges
        '
        Me.chkPromptToSaveChanges.AutoSize = True
        Me.chkPromptToSaveChanges.BackColor = System.Drawing.Color.Transparent
        Me.chkPromptToSaveChanges.Location = New System.Drawing.Point(258, 250)
        Me.chkPromptToSaveChanges.Name = "chkPromptToSaveChanges"
        Me.chkPromptToSaveChanges.Size = New System.Drawing.Size(133, 17)
        Me.chkPromptToSaveChanges.TabIndex = 28
        Me.chkPromptToSaveChanges.Text = "Änderungen speichern"
        Me.chkPromptToSaveChanges.UseVisualStyleBackColor = False
        '
        'chkUseEmbeddedColorProfile
        '
        Me.chkUseEmbeddedColorProfile.BackColor = System.Drawing.Color.Transparent
        Me.chkUseEmbeddedColorProfile.Location = New System.Drawing.Point(258, 265)
        Me.chkUseEmbeddedColorProfile.Name = "chkUseEmbeddedColorProfile"
        Me.chkUseEmbeddedColorProfile.Size = New System.Drawing.Size(133, 30)
        Me.chkUseEmbeddedColorProfile.TabIndex = 29
        Me.chkUseEmbeddedColorProfile.Text = "Eingebettetes Farbprofil verwenden"
        Me.chkUseEmbeddedColorProfile.UseVisualStyleBackColor = False
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(15, 351)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(111, 13)
        Me.Label8.TabIndex = 32
        Me.Label8.Text = "Auto correct Schwelle"
        '
        'nudAutoCorrectThreshhold
        '
        Me.nudAutoCorrectThreshhold.DecimalPlaces = 4
        Me.nudAutoCorrectThreshhold.Increment = New Decimal(New Integer() {1, 0, 0, 262144})
        Me.nudAutoCorrectThreshhold.Location = New System.Drawing.Point(201, 367)
        Me.nudAutoCorrectThreshhold.Maximum = New Decimal(New Integer() {5, 0, 0, 131072})
        Me.nudAutoCorrectThreshhold.Name = "nudAutoCorrectThreshhold"
        Me.nudAutoCorrectThreshhold.Size = New System.Drawing.Size(61, 20)
        Me.nudAutoCorrectThreshhold.TabIndex = 31
        Me.nudAutoCorrectThreshhold.Value = New Decimal(New Integer() {1, 0, 0, 196608})
        '
        'tbAutoCorrectThreshhold
        '
        Me.tbAutoCorrectThreshhold.LargeChange = 10
        Me.tbAutoCorrectThreshhold.Location = New System.Drawing.Point(12, 367)
        Me.tbAutoCorrectThreshhold.Maximum = 500
        Me.tbAutoCorrectThreshhold.Name = "tbAutoCorrectThreshhold"
        Me.tbAutoCorrectThreshhold.Size = New System.Drawing.Size(183, 45)
        Me.tbAutoCorrectThreshhold.TabIndex = 30
        Me.tbAutoCorrectThreshhold.TickFrequency = 25
        Me.tbAutoCorrectThreshhold.Value = 10
        '
        'chkFolderPreview
        '
        Me.chkFolderPreview.BackColor = System.Drawing.Color.Transparent
        Me.chkFolderPreview.Location = New System.Drawing.Point(258, 292)
        Me.chkFolderPreview.Name = "chkFolderPreview"
        Me.chkFolderPreview.Size = New System.Drawing.Size(154, 16)
        Me.chkFolderPreview.TabIndex = 33
        Me.chkFolderPreview.Text = "Ordner Voransicht"
        Me.chkFolderPreview.UseVisualStyleBackColor = False
        '
        'chkSimpleMapi
        '
        Me.chkSimpleMapi.BackColor = System.Drawing.Color.Transparent
        Me.chkSimpleMapi.Location = New System.Drawing.Point(258, 309)
        Me.chkSimpleMapi.Name = "chkSimpleMapi"
        Me.chkSimpleMapi.Size = New System.Drawing.Size(154, 16)
        Me.chkSimpleMapi.TabIndex = 34
        Me.chkSimpleMapi.Text = "Simple Mapi verwenden"
        Me.chkSimpleMapi.UseVisualStyleBackColor = False
        '
        'chkSendTo
        '
        Me.chkSendTo.BackColor = System.Drawing.Color.Transparent
        Me.chkSendTo.Location = New System.Drawing.Point(258, 327)
        Me.chkSendTo.Name = "chkSendTo"
        Me.chkSendTo.Size = New System.Drawing.Size(154, 16)
        Me.chkSendTo.TabIndex = 35
        Me.chkSendTo.Text = "Senden an thunderbird"
        Me.chkSendTo.UseVisualStyleBackColor = False
        '
        'frmSettings2
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(435, 408)
        Me.ControlBox = False
        Me.Controls.Add(Me.chkSendTo)
        Me.Controls.Add(Me.chkSimpleMapi)
        Me.Controls.Add(Me.chkFolderPreview)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.nudAutoCorrectThreshhold)
        Me.Controls.Add(Me.tbAutoCorrectThreshhold)
        Me.Controls.Add(Me.chkUseEmbeddedColorProfile)
        Me.Controls.Add(Me.chkPromptToSaveChanges)
        Me.Controls.Add(Me.txtRawFastCommand)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.nudCompression)
        Me.Controls.Add(Me.tbCompr)
        Me.Controls.Add(Me.chkSaveRawThumbs)
        Me.Controls.Add(Me.chkShowRaw)
        Me.Controls.Add(Me.chkShowPicturesScroll)
        Me.Controls.Add(Me.txtRawConvert)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnSelProgr)
        Me.Controls.Add(Me.txtRAWProgram)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtRAWCommand)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtRAWExt)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.nudThumbs)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Help.SetHelpKeyword(Me, "index.htm#1_5_3_Optionen")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSettings2"
        Me.Help.SetShowHelp(Me, True)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Einstellungen 2"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.nudThumbs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.tbCompr, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudCompression, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAutoCorrectThreshhold, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbAutoCorrectThreshhold, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents nudThumbs As System.Windows.Forms.NumericUpDown
    Friend WithEvents label2 As System.Windows.Forms.Label
    Friend WithEvents txtRAWExt As System.Windows.Forms.TextBox
    Friend WithEvents txtRAWCommand As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtRAWProgram As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnSelProgr As System.Windows.Forms.Button
    Friend WithEvents txtRawConvert As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rbtnFast As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnSlow As System.Windows.Forms.RadioButton
    Friend WithEvents chkShowPicturesScroll As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowRaw As System.Windows.Forms.CheckBox
    Friend WithEvents chkSaveRawThumbs As System.Windows.Forms.CheckBox
    Friend WithEvents tbCompr As System.Windows.Forms.TrackBar
    Friend WithEvents nudCompression As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtRawFastCommand As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkPromptToSaveChanges As System.Windows.Forms.CheckBox
    Friend WithEvents Help As System.Windows.Forms.HelpProvider
    Friend WithEvents chkUseEmbeddedColorProfile As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents nudAutoCorrectThreshhold As System.Windows.Forms.NumericUpDown
    Friend WithEvents tbAutoCorrectThreshhold As System.Windows.Forms.TrackBar
    Friend WithEvents chkFolderPreview As System.Windows.Forms.CheckBox
    Friend WithEvents chkSimpleMapi As System.Windows.Forms.CheckBox
    Friend WithEvents chkSendTo As System.Windows.Forms.CheckBox
End Class
