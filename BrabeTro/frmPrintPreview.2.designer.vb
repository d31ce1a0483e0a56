<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrintPreview
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            'PPC unter win7 Hänger ignorieren
            PPC.Dispose()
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
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.bntClose = New System.Windows.Forms.Button
        Me.btnPgRight = New System.Windows.Forms.Button
        Me.btnPgLeft = New System.Windows.Forms.Button
        Me.lblRows = New System.Windows.Forms.Label
        Me.nudRows = New System.Windows.Forms.NumericUpDown
        Me.lblColums = New System.Windows.Forms.Label
        Me.nudColumns = New System.Windows.Forms.NumericUpDown
        Me.btnPageSetup = New System.Windows.Forms.Button
        Me.btnPrint = New System.Windows.Forms.Button
        Me.btnSettings = New System.Windows.Forms.Button
        Me.PPC = New System.Windows.Forms.PrintPreviewControl
        Me.Help = New System.Windows.Forms.HelpProvider
        Me.Panel1.SuspendLayout()
        CType(Me.nudRows, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudColumns, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.bntClose)
        Me.Panel1.Controls.Add(Me.btnPgRight)
        Me.Panel1.Controls.Add(Me.btnPgLeft)
        Me.Panel1.Controls.Add(Me.lblRows)
        Me.Panel1.Controls.Add(Me.nudRows)
        Me.Panel1.Controls.Add(Me.lblColums)
        Me.Panel1.Controls.Add(Me.nudColumns)
        Me.Panel1.Controls.Add(Me.btnPageSetup)
        Me.Panel1.Controls.Add(Me.btnPrint)
        Me.Panel1.Controls.Add(Me.btnSettings)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 479)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(783, 37)
        Me.Panel1.TabIndex = 0
        '
        'bntClose
        '
        Me.bntClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bntClose.Location = New System.Drawing.Point(686, 6)
        Me.bntClose.Name = "bntClose"
        Me.bntClose.Size = New System.Drawing.Size(85, 24)
        Me.bntClose.TabIndex = 9
        Me.bntClose.Text = "Schließen"
        Me.bntClose.UseVisualStyleBackColor = True
        '
        'btnPgRight
        '
        Me.btnPgRight.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPgRight.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnPgRight.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPgRight.Location = New System.Drawing.Point(543, 3)
        Me.btnPgRight.Name = "btnPgRight"
        Me.btnPgRight.Size = New System.Drawing.Size(46, 29)
        Me.btnPgRight.TabIndex = 8
        Me.btnPgRight.Text = ">"
        Me.btnPgRight.UseVisualStyleBackColor = False
        '
        'btnPgLeft
        '
        Me.btnPgLeft.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPgLeft.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnPgLeft.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPgLeft.Location = New System.Drawing.Point(491, 3)
        Me.btnPgLeft.Name = "btnPgLeft"
        Me.btnPgLeft.Size = New System.Drawing.Size(46, 29)
        Me.btnPgLeft.TabIndex = 7
        Me.btnPgLeft.Text = "<"
        Me.btnPgLeft.UseVisualStyleBackColor = False
        '
        'lblRows
        '
        Me.lblRows.AutoSize = True
        Me.lblRows.Location = New System.Drawing.Point(307, 12)
        Me.lblRows.Name = "lblRows"
        Me.lblRows.Size = New System.Drawing.Size(36, 13)
        Me.lblRows.TabIndex = 6
        Me.lblRows.Text = "Zeilen"
        '
        'nudRows
        '
        Me.nudRows.Location = New System.Drawing.Point(349, 9)
        Me.nudRows.Maximum = New Decimal(New Integer() {16, 0, 0, 0})
        Me.nudRows.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudRows.Name = "nudRows"
        Me.nudRows.Size = New System.Drawing.Size(47, 20)
        Me.nudRows.TabIndex = 5
        Me.nudRows.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblColums
        '
        Me.lblColums.AutoSize = True
        Me.lblColums.Location = New System.Drawing.Point(205, 12)
        Me.lblColums.Name = "lblColums"
        Me.lblColums.Size = New System.Drawing.Size(43, 13)
        Me.lblColums.TabIndex = 4
        Me.lblColums.Text = "Spalten"
        '
        'nudColumns
        '
        Me.nudColumns.Location = New System.Drawing.Point(254, 9)
        Me.nudColumns.Maximum = New Decimal(New Integer() {16, 0, 0, 0})
        Me.nudColumns.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudColumns.Name = "nudColumns"
        Me.nudColumns.Size = New System.Drawing.Size(47, 20)
        Me.nudColumns.TabIndex = 3
        Me.nudColumns.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnPageSetup
        '
        Me.btnPageSetup.Location = New System.Drawing.Point(103, 6)
        Me.btnPageSetup.Name = "btnPageSetup"
        Me.btnPageSetup.Size = New System.Drawing.Size(96, 24)
        Me.btnPageSetup.TabIndex = 2
        Me.btnPageSetup.Text = "Seite einrichten"
        Me.btnPageSetup.UseVisualStyleBackColor = True
        '
        'btnPrint
        '
        Me.btnPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrint.Location = New System.Drawing.Point(595, 6)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(85, 24)
        Me.btnPrint.TabIndex = 1
        Me.btnPrint.Text = "Drucken"
        Me.btnPrint.UseVisualStyleBackColor = True
        '
        'btnSettings
        '
        Me.btnSettings.Location = New System.Drawing.Point(12, 6)
        Me.btnSettings.Name = "btnSettings"
        Me.btnSettings.Size = New System.Drawing.Size(85, 24)
        Me.btnSettings.TabIndex = 0
        Me.btnSettings.Text = "Einstellungen"
        Me.btnSettings.UseVisualStyleBackColor = True
        '
        'PPC
        '
        Me.PPC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PPC.Location = New System.Drawing.Point(0, 0)
        Me.PPC.Name = "PPC"
        Me.PPC.Size = New System.Drawing.Size(783, 479)
        Me.PPC.TabIndex = 1
        '
        'frmPrintPreview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(783, 516)
        Me.Controls.Add(Me.PPC)
        Me.Controls.Add(Me.Panel1)
        Me.Help.SetHelpKeyword(Me, "index.htm#1.1.8.Preview")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Name = "frmPrintPreview"
        Me.Help.SetShowHelp(Me, True)
        Me.Text = "Preview"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.nudRows, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudColumns, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
