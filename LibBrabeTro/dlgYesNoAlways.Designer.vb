<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgYesNoAlways
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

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

    Friend WithEvents lblDialog As System.Windows.Forms.Label
    Friend WithEvents btnYes As System.Windows.Forms.Button
    Friend WithEvents btnNo As System.Windows.Forms.Button
    Friend WithEvents btnAlways As System.Windows.Forms.Button
    Friend WithEvents btnNever As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblDialog = New System.Windows.Forms.Label
        Me.btnYes = New System.Windows.Forms.Button
        Me.btnNo = New System.Windows.Forms.Button
        Me.btnAlways = New System.Windows.Forms.Button
        Me.btnNever = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblDialog
        '
        Me.lblDialog.Location = New System.Drawing.Point(12, 9)
        Me.lblDialog.Name = "lblDialog"
        Me.lblDialog.Size = New System.Drawing.Size(399, 55)
        Me.lblDialog.TabIndex = 0
        '
        'btnYes
        '
        Me.btnYes.Location = New System.Drawing.Point(12, 72)
        Me.btnYes.Name = "btnYes"
        Me.btnYes.Size = New System.Drawing.Size(75, 23)
        Me.btnYes.TabIndex = 1
        Me.btnYes.Text = "Ja"
        '
        'btnNo
        '
        Me.btnNo.Location = New System.Drawing.Point(93, 72)
        Me.btnNo.Name = "btnNo"
        Me.btnNo.Size = New System.Drawing.Size(75, 23)
        Me.btnNo.TabIndex = 2
        Me.btnNo.Text = "Nein"
        '
        'btnAlways
        '
        Me.btnAlways.Location = New System.Drawing.Point(174, 72)
        Me.btnAlways.Name = "btnAlways"
        Me.btnAlways.Size = New System.Drawing.Size(75, 23)
        Me.btnAlways.TabIndex = 3
        Me.btnAlways.Text = "Immer"
        '
        'btnNever
        '
        Me.btnNever.Location = New System.Drawing.Point(255, 72)
        Me.btnNever.Name = "btnNever"
        Me.btnNever.Size = New System.Drawing.Size(75, 23)
        Me.btnNever.TabIndex = 4
        Me.btnNever.Text = "Nie"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(336, 72)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Abbrechen"
        '
        'dlgYesNoAlways
        '
        Me.AcceptButton = Me.btnYes
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(423, 107)
        Me.Controls.Add(Me.lblDialog)
        Me.Controls.Add(Me.btnYes)
        Me.Controls.Add(Me.btnNo)
        Me.Controls.Add(Me.btnAlways)
        Me.Controls.Add(Me.btnNever)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dlgYesNoAlways"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "BrabeTro"
        Me.ResumeLayout(False)

    End Sub
End Class
