<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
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
        Me.nudPicsPerPage = New System.Windows.Forms.NumericUpDown()
        Me.lblPicsPerPage = New System.Windows.Forms.Label()
        Me.chkFitToPage = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.cbPaperSize = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbPrinterResolution = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cbPrinter = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cbPaperSource = New System.Windows.Forms.ComboBox()
        Me.btnSetMargins = New System.Windows.Forms.Button()
        Me.Help = New System.Windows.Forms.HelpProvider()
        Me.btnExtSettings = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbDuplex = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudPicWidth = New System.Windows.Forms.NumericUpDown()
        Me.nudPicHeight = New System.Windows.Forms.NumericUpDown()
        Me.optPrintSize = New System.Windows.Forms.RadioButton()
        Me.optPrintNumber = New System.Windows.Forms.RadioButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        CType(Me.nudPicsPerPage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPicWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPicHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'nudPicsPerPage
        '
        Me.nudPicsPerPage.Location = New System.Drawing.Point(65, 74)
        Me.nudPicsPerPage.Maximum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudPicsPerPage.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPicsPerPage.Name = "nudPicsPerPage"
        Me.nudPicsPerPage.Size = New System.Drawing.Size(47, 20)
        Me.nudPicsPerPage.TabIndex = 0
        Me.nudPicsPerPage.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblPicsPerPage
        '
        Me.lblPicsPerPage.AutoSize = True
        Me.lblPicsPerPage.Location = New System.Drawing.Point(62, 58)
        Me.lblPicsPerPage.Name = "lblPicsPerPage"
        Me.lblPicsPerPage.Size = New System.Drawing.Size(78, 13)
        Me.lblPicsPerPage.TabIndex = 1
        Me.lblPicsPerPage.Text = "Bilder pro Seite"
        '
        'chkFitToPage
        '
        Me.chkFitToPage.AutoSize = True
        Me.chkFitToPage.Location = New System.Drawing.Point(32, 104)
        Me.chkFitToPage.Name = "chkFitToPage"
        Me.chkFitToPage.Size = New System.Drawing.Size(116, 17)
        Me.chkFitToPage.TabIndex = 2
        Me.chkFitToPage.Text = "An Seite Anpassen"
        Me.chkFitToPage.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(241, 277)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(71, 31)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(164, 277)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(71, 31)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'cbPaperSize
        '
        Me.cbPaperSize.FormattingEnabled = True
        Me.cbPaperSize.Location = New System.Drawing.Point(154, 114)
        Me.cbPaperSize.Name = "cbPaperSize"
        Me.cbPaperSize.Size = New System.Drawing.Size(157, 21)
        Me.cbPaperSize.TabIndex = 7
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(152, 98)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Papiergröße"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(151, 138)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(82, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Druckauflösung"
        '
        'cbPrinterResolution
        '
        Me.cbPrinterResolution.FormattingEnabled = True
        Me.cbPrinterResolution.Location = New System.Drawing.Point(155, 154)
        Me.cbPrinterResolution.Name = "cbPrinterResolution"
        Me.cbPrinterResolution.Size = New System.Drawing.Size(157, 21)
        Me.cbPrinterResolution.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(151, 58)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(45, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Drucker"
        '
        'cbPrinter
        '
        Me.cbPrinter.FormattingEnabled = True
        Me.cbPrinter.Location = New System.Drawing.Point(154, 74)
        Me.cbPrinter.Name = "cbPrinter"
        Me.cbPrinter.Size = New System.Drawing.Size(157, 21)
        Me.cbPrinter.TabIndex = 11
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(151, 180)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(75, 13)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Papierschacht"
        '
        'cbPaperSource
        '
        Me.cbPaperSource.FormattingEnabled = True
        Me.cbPaperSource.Location = New System.Drawing.Point(154, 196)
        Me.cbPaperSource.Name = "cbPaperSource"
        Me.cbPaperSource.Size = New System.Drawing.Size(157, 21)
        Me.cbPaperSource.TabIndex = 13
        '
        'btnSetMargins
        '
        Me.btnSetMargins.Location = New System.Drawing.Point(32, 127)
        Me.btnSetMargins.Name = "btnSetMargins"
        Me.btnSetMargins.Size = New System.Drawing.Size(113, 45)
        Me.btnSetMargins.TabIndex = 15
        Me.btnSetMargins.Text = "Ränder auf Minimum setzen"
        Me.btnSetMargins.UseVisualStyleBackColor = True
        '
        'btnExtSettings
        '
        Me.btnExtSettings.Location = New System.Drawing.Point(32, 178)
        Me.btnExtSettings.Name = "btnExtSettings"
        Me.btnExtSettings.Size = New System.Drawing.Size(113, 39)
        Me.btnExtSettings.TabIndex = 16
        Me.btnExtSettings.Text = "erweiterte Einstellungen"
        Me.btnExtSettings.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(151, 225)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 13)
        Me.Label1.TabIndex = 19
        Me.Label1.Text = "Duplex"
        '
        'cbDuplex
        '
        Me.cbDuplex.FormattingEnabled = True
        Me.cbDuplex.Location = New System.Drawing.Point(154, 241)
        Me.cbDuplex.Name = "cbDuplex"
        Me.cbDuplex.Size = New System.Drawing.Size(157, 21)
        Me.cbDuplex.TabIndex = 18
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(62, 19)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(50, 13)
        Me.Label6.TabIndex = 20
        Me.Label6.Text = "Bildbreite"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(132, 19)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(48, 13)
        Me.Label7.TabIndex = 21
        Me.Label7.Text = "Bildhöhe"
        '
        'nudPicWidth
        '
        Me.nudPicWidth.DecimalPlaces = 1
        Me.nudPicWidth.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.nudPicWidth.Location = New System.Drawing.Point(65, 35)
        Me.nudPicWidth.Maximum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudPicWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPicWidth.Name = "nudPicWidth"
        Me.nudPicWidth.Size = New System.Drawing.Size(47, 20)
        Me.nudPicWidth.TabIndex = 22
        Me.nudPicWidth.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudPicHeight
        '
        Me.nudPicHeight.DecimalPlaces = 1
        Me.nudPicHeight.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.nudPicHeight.Location = New System.Drawing.Point(133, 35)
        Me.nudPicHeight.Maximum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudPicHeight.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPicHeight.Name = "nudPicHeight"
        Me.nudPicHeight.Size = New System.Drawing.Size(47, 20)
        Me.nudPicHeight.TabIndex = 23
        Me.nudPicHeight.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'optPrintSize
        '
        Me.optPrintSize.AutoSize = True
        Me.optPrintSize.Location = New System.Drawing.Point(13, 3)
        Me.optPrintSize.Name = "optPrintSize"
        Me.optPrintSize.Size = New System.Drawing.Size(14, 13)
        Me.optPrintSize.TabIndex = 0
        Me.optPrintSize.TabStop = True
        Me.optPrintSize.UseVisualStyleBackColor = True
        '
        'optPrintNumber
        '
        Me.optPrintNumber.AutoSize = True
        Me.optPrintNumber.Checked = True
        Me.optPrintNumber.Location = New System.Drawing.Point(13, 42)
        Me.optPrintNumber.Name = "optPrintNumber"
        Me.optPrintNumber.Size = New System.Drawing.Size(14, 13)
        Me.optPrintNumber.TabIndex = 1
        Me.optPrintNumber.TabStop = True
        Me.optPrintNumber.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.optPrintNumber)
        Me.Panel1.Controls.Add(Me.optPrintSize)
        Me.Panel1.Location = New System.Drawing.Point(21, 35)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(35, 60)
        Me.Panel1.TabIndex = 25
        '
        'frmSettings
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(324, 320)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.nudPicHeight)
        Me.Controls.Add(Me.nudPicWidth)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cbDuplex)
        Me.Controls.Add(Me.btnExtSettings)
        Me.Controls.Add(Me.btnSetMargins)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cbPaperSource)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cbPrinter)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cbPrinterResolution)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cbPaperSize)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkFitToPage)
        Me.Controls.Add(Me.lblPicsPerPage)
        Me.Controls.Add(Me.nudPicsPerPage)
        Me.Help.SetHelpKeyword(Me, "index.htm#1.1.4.PrintOptions")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Name = "frmSettings"
        Me.Help.SetShowHelp(Me, True)
        Me.Text = "settings"
        CType(Me.nudPicsPerPage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPicWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPicHeight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents nudPicsPerPage As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPicsPerPage As System.Windows.Forms.Label
    Friend WithEvents chkFitToPage As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents cbPaperSize As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cbPrinterResolution As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cbPrinter As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cbPaperSource As System.Windows.Forms.ComboBox
    Friend WithEvents btnSetMargins As System.Windows.Forms.Button
    Friend WithEvents Help As System.Windows.Forms.HelpProvider
    Friend WithEvents btnExtSettings As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbDuplex As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents nudPicWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudPicHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents optPrintNumber As System.Windows.Forms.RadioButton
    Friend WithEvents optPrintSize As System.Windows.Forms.RadioButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
End Class
