<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmQuery
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtCategory = New System.Windows.Forms.TextBox()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtComment = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chkWholeWord = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.dtCreatedFrom = New System.Windows.Forms.DateTimePicker()
        Me.dtCreatedTo = New System.Windows.Forms.DateTimePicker()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.dtModifiedTo = New System.Windows.Forms.DateTimePicker()
        Me.dtModifiedFrom = New System.Windows.Forms.DateTimePicker()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(277, 229)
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
        Me.Label1.Location = New System.Drawing.Point(4, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(113, 17)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Kategorie"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtCategory
        '
        Me.txtCategory.Location = New System.Drawing.Point(121, 22)
        Me.txtCategory.Name = "txtCategory"
        Me.txtCategory.Size = New System.Drawing.Size(299, 20)
        Me.txtCategory.TabIndex = 2
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(121, 48)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(299, 20)
        Me.txtName.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 51)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(107, 17)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Name"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtComment
        '
        Me.txtComment.Location = New System.Drawing.Point(121, 74)
        Me.txtComment.Name = "txtComment"
        Me.txtComment.Size = New System.Drawing.Size(299, 20)
        Me.txtComment.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(4, 77)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(113, 17)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Kommentar"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(121, 100)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(299, 20)
        Me.txtDescription.TabIndex = 8
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(7, 103)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(110, 20)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Beschreibung"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'chkWholeWord
        '
        Me.chkWholeWord.BackColor = System.Drawing.SystemColors.Control
        Me.chkWholeWord.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkWholeWord.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkWholeWord.Location = New System.Drawing.Point(299, 205)
        Me.chkWholeWord.Name = "chkWholeWord"
        Me.chkWholeWord.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkWholeWord.Size = New System.Drawing.Size(121, 18)
        Me.chkWholeWord.TabIndex = 9
        Me.chkWholeWord.Text = "ganzes Wort"
        Me.chkWholeWord.UseVisualStyleBackColor = False
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(7, 130)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(110, 20)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Erstellungdatum"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'dtCreatedFrom
        '
        Me.dtCreatedFrom.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtCreatedFrom.Location = New System.Drawing.Point(123, 126)
        Me.dtCreatedFrom.Name = "dtCreatedFrom"
        Me.dtCreatedFrom.Size = New System.Drawing.Size(122, 20)
        Me.dtCreatedFrom.TabIndex = 11
        Me.dtCreatedFrom.Value = New Date(1753, 1, 1, 0, 0, 0, 0)
        '
        'dtCreatedTo
        '
        Me.dtCreatedTo.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtCreatedTo.Location = New System.Drawing.Point(301, 126)
        Me.dtCreatedTo.Name = "dtCreatedTo"
        Me.dtCreatedTo.Size = New System.Drawing.Size(122, 20)
        Me.dtCreatedTo.TabIndex = 12
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(256, 130)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(39, 16)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "bis"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(256, 159)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(39, 16)
        Me.Label7.TabIndex = 17
        Me.Label7.Text = "bis"
        '
        'dtModifiedTo
        '
        Me.dtModifiedTo.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtModifiedTo.Location = New System.Drawing.Point(301, 155)
        Me.dtModifiedTo.Name = "dtModifiedTo"
        Me.dtModifiedTo.Size = New System.Drawing.Size(122, 20)
        Me.dtModifiedTo.TabIndex = 16
        '
        'dtModifiedFrom
        '
        Me.dtModifiedFrom.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtModifiedFrom.Location = New System.Drawing.Point(123, 155)
        Me.dtModifiedFrom.Name = "dtModifiedFrom"
        Me.dtModifiedFrom.Size = New System.Drawing.Size(122, 20)
        Me.dtModifiedFrom.TabIndex = 15
        Me.dtModifiedFrom.Value = New Date(1753, 1, 1, 0, 0, 0, 0)
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(7, 159)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(110, 20)
        Me.Label8.TabIndex = 14
        Me.Label8.Text = "Änderungsdatum"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'frmQuery
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(435, 270)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.dtModifiedTo)
        Me.Controls.Add(Me.dtModifiedFrom)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.dtCreatedTo)
        Me.Controls.Add(Me.dtCreatedFrom)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.chkWholeWord)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtComment)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtCategory)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmQuery"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmQuery"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtCategory As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtComment As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents chkWholeWord As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents dtCreatedFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtCreatedTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents dtModifiedTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtModifiedFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label8 As System.Windows.Forms.Label

End Class
