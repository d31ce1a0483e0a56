<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgSave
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblDialog = New System.Windows.Forms.Label()
        Me.chkPrompt = New System.Windows.Forms.CheckBox()
        Me.chkOverwrite = New System.Windows.Forms.CheckBox()
        Me.chkShowInViewer = New System.Windows.Forms.CheckBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnDontSave = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblDialog
        '
        Me.lblDialog.Location = New System.Drawing.Point(12, 9)
        Me.lblDialog.Name = "lblDialog"
        Me.lblDialog.Size = New System.Drawing.Size(330, 32)
        Me.lblDialog.TabIndex = 0
        '
        'chkPrompt
        '
        Me.chkPrompt.AutoSize = True
        Me.chkPrompt.Location = New System.Drawing.Point(15, 48)
        Me.chkPrompt.Name = "chkPrompt"
        Me.chkPrompt.TabIndex = 1
        '
        'chkOverwrite
        '
        Me.chkOverwrite.AutoSize = True
        Me.chkOverwrite.Location = New System.Drawing.Point(15, 71)
        Me.chkOverwrite.Name = "chkOverwrite"
        Me.chkOverwrite.TabIndex = 2
        '
        'chkShowInViewer
        '
        Me.chkShowInViewer.AutoSize = True
        Me.chkShowInViewer.Location = New System.Drawing.Point(15, 94)
        Me.chkShowInViewer.Name = "chkShowInViewer"
        Me.chkShowInViewer.TabIndex = 3
        '
        'btnSave
        '
        Me.btnSave.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.btnSave.Location = New System.Drawing.Point(136, 126)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(100, 23)
        Me.btnSave.TabIndex = 4
        '
        'btnDontSave
        '
        Me.btnDontSave.DialogResult = System.Windows.Forms.DialogResult.No
        Me.btnDontSave.Location = New System.Drawing.Point(242, 126)
        Me.btnDontSave.Name = "btnDontSave"
        Me.btnDontSave.Size = New System.Drawing.Size(100, 23)
        Me.btnDontSave.TabIndex = 5
        '
        'dlgSave
        '
        Me.AcceptButton = Me.btnSave
        Me.CancelButton = Me.btnDontSave
        Me.ClientSize = New System.Drawing.Size(354, 161)
        Me.Controls.Add(Me.lblDialog)
        Me.Controls.Add(Me.chkPrompt)
        Me.Controls.Add(Me.chkOverwrite)
        Me.Controls.Add(Me.chkShowInViewer)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnDontSave)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dlgSave"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Änderungen speichern"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblDialog As System.Windows.Forms.Label
    Friend WithEvents chkPrompt As System.Windows.Forms.CheckBox
    Friend WithEvents chkOverwrite As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowInViewer As System.Windows.Forms.CheckBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnDontSave As System.Windows.Forms.Button
End Class
