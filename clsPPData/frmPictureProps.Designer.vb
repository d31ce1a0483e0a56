<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPictureProps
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtFile = New System.Windows.Forms.TextBox
        Me.btnSelProgr = New System.Windows.Forms.Button
        Me.txtComment = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtName = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.dtLastChange = New System.Windows.Forms.DateTimePicker
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.dtCreated = New System.Windows.Forms.DateTimePicker
        Me.txtWidth = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.TxtHeight = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.txtFileLen = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.nudPosition = New System.Windows.Forms.NumericUpDown
        Me.Label10 = New System.Windows.Forms.Label
        Me.chkUpdateExif = New System.Windows.Forms.CheckBox
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.nudPosition, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(277, 274)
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
        Me.Label1.Location = New System.Drawing.Point(2, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(69, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Datei"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtFile
        '
        Me.txtFile.Location = New System.Drawing.Point(77, 16)
        Me.txtFile.MaxLength = 255
        Me.txtFile.Name = "txtFile"
        Me.txtFile.Size = New System.Drawing.Size(287, 20)
        Me.txtFile.TabIndex = 2
        '
        'btnSelProgr
        '
        Me.btnSelProgr.Location = New System.Drawing.Point(370, 16)
        Me.btnSelProgr.Name = "btnSelProgr"
        Me.btnSelProgr.Size = New System.Drawing.Size(63, 19)
        Me.btnSelProgr.TabIndex = 16
        Me.btnSelProgr.Text = "Auswahl"
        Me.btnSelProgr.UseVisualStyleBackColor = True
        '
        'txtComment
        '
        Me.txtComment.Location = New System.Drawing.Point(77, 42)
        Me.txtComment.MaxLength = 1023
        Me.txtComment.Name = "txtComment"
        Me.txtComment.Size = New System.Drawing.Size(287, 20)
        Me.txtComment.TabIndex = 18
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(2, 45)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 13)
        Me.Label2.TabIndex = 17
        Me.Label2.Text = "Kommentar"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(77, 68)
        Me.txtDescription.MaxLength = 1023
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(287, 20)
        Me.txtDescription.TabIndex = 20
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(-1, 71)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(72, 13)
        Me.Label3.TabIndex = 19
        Me.Label3.Text = "Beschreibung"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(77, 94)
        Me.txtName.MaxLength = 50
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(287, 20)
        Me.txtName.TabIndex = 22
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(2, 97)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(69, 13)
        Me.Label4.TabIndex = 21
        Me.Label4.Text = "Name"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'dtLastChange
        '
        Me.dtLastChange.Location = New System.Drawing.Point(163, 120)
        Me.dtLastChange.Name = "dtLastChange"
        Me.dtLastChange.Size = New System.Drawing.Size(201, 20)
        Me.dtLastChange.TabIndex = 23
        Me.dtLastChange.Value = New Date(2009, 11, 8, 0, 0, 0, 0)
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(58, 124)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(99, 13)
        Me.Label5.TabIndex = 24
        Me.Label5.Text = "Änderungsdatum"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(66, 151)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(91, 13)
        Me.Label6.TabIndex = 26
        Me.Label6.Text = "Erstellungdatum"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'dtCreated
        '
        Me.dtCreated.Location = New System.Drawing.Point(163, 147)
        Me.dtCreated.Name = "dtCreated"
        Me.dtCreated.Size = New System.Drawing.Size(201, 20)
        Me.dtCreated.TabIndex = 25
        '
        'txtWidth
        '
        Me.txtWidth.Location = New System.Drawing.Point(78, 173)
        Me.txtWidth.MaxLength = 50
        Me.txtWidth.Name = "txtWidth"
        Me.txtWidth.ReadOnly = True
        Me.txtWidth.Size = New System.Drawing.Size(287, 20)
        Me.txtWidth.TabIndex = 28
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(2, 176)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(69, 13)
        Me.Label7.TabIndex = 27
        Me.Label7.Text = "Breite"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'TxtHeight
        '
        Me.TxtHeight.Location = New System.Drawing.Point(78, 199)
        Me.TxtHeight.MaxLength = 50
        Me.TxtHeight.Name = "TxtHeight"
        Me.TxtHeight.ReadOnly = True
        Me.TxtHeight.Size = New System.Drawing.Size(287, 20)
        Me.TxtHeight.TabIndex = 30
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(2, 202)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(68, 13)
        Me.Label8.TabIndex = 29
        Me.Label8.Text = "Höhe"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtFileLen
        '
        Me.txtFileLen.Location = New System.Drawing.Point(77, 225)
        Me.txtFileLen.MaxLength = 50
        Me.txtFileLen.Name = "txtFileLen"
        Me.txtFileLen.ReadOnly = True
        Me.txtFileLen.Size = New System.Drawing.Size(287, 20)
        Me.txtFileLen.TabIndex = 32
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(2, 228)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(68, 13)
        Me.Label9.TabIndex = 31
        Me.Label9.Text = "Dateigröße"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'nudPosition
        '
        Me.nudPosition.AutoSize = True
        Me.nudPosition.Location = New System.Drawing.Point(77, 251)
        Me.nudPosition.Maximum = New Decimal(New Integer() {-1, 2147483647, 0, 0})
        Me.nudPosition.Name = "nudPosition"
        Me.nudPosition.Size = New System.Drawing.Size(47, 20)
        Me.nudPosition.TabIndex = 33
        Me.nudPosition.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(12, 253)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(58, 13)
        Me.Label10.TabIndex = 34
        Me.Label10.Text = "Position"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'chkUpdateExif
        '
        Me.chkUpdateExif.AutoSize = True
        Me.chkUpdateExif.Location = New System.Drawing.Point(145, 252)
        Me.chkUpdateExif.Name = "chkUpdateExif"
        Me.chkUpdateExif.Size = New System.Drawing.Size(85, 17)
        Me.chkUpdateExif.TabIndex = 35
        Me.chkUpdateExif.Text = "Exif updaten"
        Me.chkUpdateExif.UseVisualStyleBackColor = True
        '
        'frmPictureProps
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(435, 315)
        Me.Controls.Add(Me.chkUpdateExif)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.nudPosition)
        Me.Controls.Add(Me.txtFileLen)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.TxtHeight)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtWidth)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.dtCreated)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.dtLastChange)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtComment)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnSelProgr)
        Me.Controls.Add(Me.txtFile)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPictureProps"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmPictureProps"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.nudPosition, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents btnSelProgr As System.Windows.Forms.Button
    Friend WithEvents txtComment As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents dtLastChange As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents dtCreated As System.Windows.Forms.DateTimePicker
    Friend WithEvents txtWidth As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TxtHeight As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtFileLen As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents nudPosition As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents chkUpdateExif As System.Windows.Forms.CheckBox
End Class
