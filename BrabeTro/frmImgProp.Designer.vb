<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImgProp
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
        Me.lblProp1 = New System.Windows.Forms.Label
        Me.btnClose = New System.Windows.Forms.Button
        Me.txtProp1 = New System.Windows.Forms.TextBox
        Me.Help = New System.Windows.Forms.HelpProvider
        Me.SuspendLayout()
        '
        'lblProp1
        '
        Me.lblProp1.Location = New System.Drawing.Point(12, 21)
        Me.lblProp1.Name = "lblProp1"
        Me.lblProp1.Size = New System.Drawing.Size(169, 18)
        Me.lblProp1.TabIndex = 0
        Me.lblProp1.Text = "Label1"
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(365, 396)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(96, 24)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "schließen"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'txtProp1
        '
        Me.txtProp1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtProp1.Location = New System.Drawing.Point(200, 21)
        Me.txtProp1.Name = "txtProp1"
        Me.txtProp1.Size = New System.Drawing.Size(253, 20)
        Me.txtProp1.TabIndex = 3
        '
        'frmImgProp
        '
        Me.AcceptButton = Me.btnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(473, 432)
        Me.Controls.Add(Me.txtProp1)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.lblProp1)
        Me.Help.SetHelpKeyword(Me, "index.htm#1.2.16_Eigenschaften")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Name = "frmImgProp"
        Me.Help.SetShowHelp(Me, True)
        Me.Text = "Properties"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblProp1 As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents txtProp1 As System.Windows.Forms.TextBox
    Friend WithEvents Help As System.Windows.Forms.HelpProvider
End Class
