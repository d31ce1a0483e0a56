<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBulkUpdate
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.optKeepComment = New System.Windows.Forms.RadioButton()
        Me.txtComment = New System.Windows.Forms.TextBox()
        Me.optTakeExifComment = New System.Windows.Forms.RadioButton()
        Me.optComment = New System.Windows.Forms.RadioButton()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.optKeepDescription = New System.Windows.Forms.RadioButton()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.optTakeExifDescription = New System.Windows.Forms.RadioButton()
        Me.optDescription = New System.Windows.Forms.RadioButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.txtStdName = New System.Windows.Forms.TextBox()
        Me.optStdName = New System.Windows.Forms.RadioButton()
        Me.optCreatePicNameFromFile = New System.Windows.Forms.RadioButton()
        Me.optKeepPictureName = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.optKeepThumbs = New System.Windows.Forms.RadioButton()
        Me.rbtnSlow = New System.Windows.Forms.RadioButton()
        Me.rbtnFast = New System.Windows.Forms.RadioButton()
        Me.chkUpdateExif = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(273, 300)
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
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.optKeepComment)
        Me.Panel2.Controls.Add(Me.txtComment)
        Me.Panel2.Controls.Add(Me.optTakeExifComment)
        Me.Panel2.Controls.Add(Me.optComment)
        Me.Panel2.Location = New System.Drawing.Point(11, 12)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(411, 86)
        Me.Panel2.TabIndex = 4
        '
        'optKeepComment
        '
        Me.optKeepComment.AutoSize = True
        Me.optKeepComment.Location = New System.Drawing.Point(3, 57)
        Me.optKeepComment.Name = "optKeepComment"
        Me.optKeepComment.Size = New System.Drawing.Size(188, 17)
        Me.optKeepComment.TabIndex = 4
        Me.optKeepComment.Text = "vorhandenen Kommentar behalten"
        Me.optKeepComment.UseVisualStyleBackColor = True
        '
        'txtComment
        '
        Me.txtComment.Location = New System.Drawing.Point(150, 10)
        Me.txtComment.Name = "txtComment"
        Me.txtComment.Size = New System.Drawing.Size(250, 20)
        Me.txtComment.TabIndex = 3
        Me.txtComment.Text = "Sample nehmen"
        '
        'optTakeExifComment
        '
        Me.optTakeExifComment.AutoSize = True
        Me.optTakeExifComment.Location = New System.Drawing.Point(3, 34)
        Me.optTakeExifComment.Name = "optTakeExifComment"
        Me.optTakeExifComment.Size = New System.Drawing.Size(139, 17)
        Me.optTakeExifComment.TabIndex = 1
        Me.optTakeExifComment.Text = "Exif Kommentar nehmen"
        Me.optTakeExifComment.UseVisualStyleBackColor = True
        '
        'optComment
        '
        Me.optComment.AutoSize = True
        Me.optComment.Checked = True
        Me.optComment.Location = New System.Drawing.Point(3, 11)
        Me.optComment.Name = "optComment"
        Me.optComment.Size = New System.Drawing.Size(117, 17)
        Me.optComment.TabIndex = 0
        Me.optComment.TabStop = True
        Me.optComment.Text = "Standartkommentar"
        Me.optComment.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.optKeepDescription)
        Me.Panel3.Controls.Add(Me.txtDescription)
        Me.Panel3.Controls.Add(Me.optTakeExifDescription)
        Me.Panel3.Controls.Add(Me.optDescription)
        Me.Panel3.Location = New System.Drawing.Point(11, 92)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(411, 90)
        Me.Panel3.TabIndex = 5
        '
        'optKeepDescription
        '
        Me.optKeepDescription.AutoSize = True
        Me.optKeepDescription.Location = New System.Drawing.Point(3, 57)
        Me.optKeepDescription.Name = "optKeepDescription"
        Me.optKeepDescription.Size = New System.Drawing.Size(194, 17)
        Me.optKeepDescription.TabIndex = 4
        Me.optKeepDescription.Text = "vorhandene Beschreibung behalten"
        Me.optKeepDescription.UseVisualStyleBackColor = True
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(150, 10)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(250, 20)
        Me.txtDescription.TabIndex = 3
        Me.txtDescription.Text = "Sample nehmen"
        '
        'optTakeExifDescription
        '
        Me.optTakeExifDescription.AutoSize = True
        Me.optTakeExifDescription.Location = New System.Drawing.Point(3, 34)
        Me.optTakeExifDescription.Name = "optTakeExifDescription"
        Me.optTakeExifDescription.Size = New System.Drawing.Size(151, 17)
        Me.optTakeExifDescription.TabIndex = 1
        Me.optTakeExifDescription.Text = "Exif Beschreibung nehmen"
        Me.optTakeExifDescription.UseVisualStyleBackColor = True
        '
        'optDescription
        '
        Me.optDescription.AutoSize = True
        Me.optDescription.Checked = True
        Me.optDescription.Location = New System.Drawing.Point(3, 11)
        Me.optDescription.Name = "optDescription"
        Me.optDescription.Size = New System.Drawing.Size(133, 17)
        Me.optDescription.TabIndex = 0
        Me.optDescription.TabStop = True
        Me.optDescription.Text = "Standart Beschreibung"
        Me.optDescription.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.txtStdName)
        Me.Panel1.Controls.Add(Me.optStdName)
        Me.Panel1.Controls.Add(Me.optCreatePicNameFromFile)
        Me.Panel1.Controls.Add(Me.optKeepPictureName)
        Me.Panel1.Location = New System.Drawing.Point(11, 172)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(411, 74)
        Me.Panel1.TabIndex = 6
        '
        'txtStdName
        '
        Me.txtStdName.Location = New System.Drawing.Point(147, 7)
        Me.txtStdName.Name = "txtStdName"
        Me.txtStdName.Size = New System.Drawing.Size(250, 20)
        Me.txtStdName.TabIndex = 7
        Me.txtStdName.Text = "Sample nehmen"
        '
        'optStdName
        '
        Me.optStdName.AutoSize = True
        Me.optStdName.Location = New System.Drawing.Point(3, 7)
        Me.optStdName.Name = "optStdName"
        Me.optStdName.Size = New System.Drawing.Size(91, 17)
        Me.optStdName.TabIndex = 5
        Me.optStdName.TabStop = True
        Me.optStdName.Text = "Standartname"
        Me.optStdName.UseVisualStyleBackColor = True
        '
        'optCreatePicNameFromFile
        '
        Me.optCreatePicNameFromFile.AutoSize = True
        Me.optCreatePicNameFromFile.Location = New System.Drawing.Point(3, 54)
        Me.optCreatePicNameFromFile.Name = "optCreatePicNameFromFile"
        Me.optCreatePicNameFromFile.Size = New System.Drawing.Size(187, 17)
        Me.optCreatePicNameFromFile.TabIndex = 4
        Me.optCreatePicNameFromFile.TabStop = True
        Me.optCreatePicNameFromFile.Text = "BildNamen aus Dateinamen bilden"
        Me.optCreatePicNameFromFile.UseVisualStyleBackColor = True
        '
        'optKeepPictureName
        '
        Me.optKeepPictureName.AutoSize = True
        Me.optKeepPictureName.Location = New System.Drawing.Point(3, 31)
        Me.optKeepPictureName.Name = "optKeepPictureName"
        Me.optKeepPictureName.Size = New System.Drawing.Size(188, 17)
        Me.optKeepPictureName.TabIndex = 1
        Me.optKeepPictureName.TabStop = True
        Me.optKeepPictureName.Text = "Vorhandenen Bildnamen behalten "
        Me.optKeepPictureName.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.optKeepThumbs)
        Me.GroupBox1.Controls.Add(Me.rbtnSlow)
        Me.GroupBox1.Controls.Add(Me.rbtnFast)
        Me.GroupBox1.Location = New System.Drawing.Point(101, 252)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(321, 37)
        Me.GroupBox1.TabIndex = 20
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Thumbnails"
        '
        'optKeepThumbs
        '
        Me.optKeepThumbs.AutoSize = True
        Me.optKeepThumbs.Location = New System.Drawing.Point(6, 14)
        Me.optKeepThumbs.Name = "optKeepThumbs"
        Me.optKeepThumbs.Size = New System.Drawing.Size(84, 17)
        Me.optKeepThumbs.TabIndex = 21
        Me.optKeepThumbs.TabStop = True
        Me.optKeepThumbs.Text = "nicht ändern"
        Me.optKeepThumbs.UseVisualStyleBackColor = True
        '
        'rbtnSlow
        '
        Me.rbtnSlow.AutoSize = True
        Me.rbtnSlow.Location = New System.Drawing.Point(108, 14)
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
        Me.rbtnFast.Location = New System.Drawing.Point(256, 14)
        Me.rbtnFast.Name = "rbtnFast"
        Me.rbtnFast.Size = New System.Drawing.Size(58, 17)
        Me.rbtnFast.TabIndex = 19
        Me.rbtnFast.TabStop = True
        Me.rbtnFast.Text = "schnell"
        Me.rbtnFast.UseVisualStyleBackColor = True
        '
        'chkUpdateExif
        '
        Me.chkUpdateExif.AutoSize = True
        Me.chkUpdateExif.Location = New System.Drawing.Point(11, 267)
        Me.chkUpdateExif.Name = "chkUpdateExif"
        Me.chkUpdateExif.Size = New System.Drawing.Size(85, 17)
        Me.chkUpdateExif.TabIndex = 21
        Me.chkUpdateExif.Text = "Exif updaten"
        Me.chkUpdateExif.UseVisualStyleBackColor = True
        '
        'frmBulkUpdate
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(431, 341)
        Me.Controls.Add(Me.chkUpdateExif)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBulkUpdate"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmBulkUpdate"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents txtComment As System.Windows.Forms.TextBox
    Friend WithEvents optTakeExifComment As System.Windows.Forms.RadioButton
    Friend WithEvents optComment As System.Windows.Forms.RadioButton
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents optTakeExifDescription As System.Windows.Forms.RadioButton
    Friend WithEvents optDescription As System.Windows.Forms.RadioButton
    Friend WithEvents optKeepComment As System.Windows.Forms.RadioButton
    Friend WithEvents optKeepDescription As System.Windows.Forms.RadioButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents optKeepPictureName As System.Windows.Forms.RadioButton
    Friend WithEvents optCreatePicNameFromFile As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rbtnSlow As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnFast As System.Windows.Forms.RadioButton
    Friend WithEvents optKeepThumbs As System.Windows.Forms.RadioButton
    Friend WithEvents txtStdName As System.Windows.Forms.TextBox
    Friend WithEvents optStdName As System.Windows.Forms.RadioButton
    Friend WithEvents chkUpdateExif As System.Windows.Forms.CheckBox

End Class
