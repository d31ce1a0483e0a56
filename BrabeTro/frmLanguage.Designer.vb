<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLanguage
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
        Me.lblLanguage = New System.Windows.Forms.Label()
        Me.optLangGerman = New System.Windows.Forms.RadioButton()
        Me.optLangEnglish = New System.Windows.Forms.RadioButton()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.Help = New System.Windows.Forms.HelpProvider()
        Me.SuspendLayout()
        '
        'lblLanguage
        '
        Me.lblLanguage.Location = New System.Drawing.Point(12, 9)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(260, 20)
        Me.lblLanguage.TabIndex = 0
        '
        'optLangGerman
        '
        Me.optLangGerman.AutoSize = True
        Me.optLangGerman.Location = New System.Drawing.Point(15, 36)
        Me.optLangGerman.Name = "optLangGerman"
        Me.optLangGerman.TabIndex = 1
        Me.optLangGerman.Tag = "Deutsch"
        Me.optLangGerman.Text = "Deutsch"
        '
        'optLangEnglish
        '
        Me.optLangEnglish.AutoSize = True
        Me.optLangEnglish.Location = New System.Drawing.Point(15, 59)
        Me.optLangEnglish.Name = "optLangEnglish"
        Me.optLangEnglish.TabIndex = 2
        Me.optLangEnglish.Tag = "English"
        Me.optLangEnglish.Text = "English"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(197, 88)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'frmLanguage
        '
        Me.AcceptButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(284, 123)
        Me.Controls.Add(Me.lblLanguage)
        Me.Controls.Add(Me.optLangGerman)
        Me.Controls.Add(Me.optLangEnglish)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLanguage"
        Me.Help.SetShowHelp(Me, True)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Sprache"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblLanguage As System.Windows.Forms.Label
    Friend WithEvents optLangGerman As System.Windows.Forms.RadioButton
    Friend WithEvents optLangEnglish As System.Windows.Forms.RadioButton
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents Help As System.Windows.Forms.HelpProvider
End Class
