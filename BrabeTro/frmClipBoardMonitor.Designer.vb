<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmClipBoardMonitor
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
        Me.components = New System.ComponentModel.Container()
        Me.TimerClipboard = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'TimerClipboard
        '
        Me.TimerClipboard.Interval = 1000
        '
        'frmClipBoardMonitor
        '
        Me.ClientSize = New System.Drawing.Size(120, 40)
        Me.Name = "frmClipBoardMonitor"
        Me.ShowInTaskbar = False
        Me.Text = "frmClipBoardMonitor"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TimerClipboard As System.Windows.Forms.Timer
End Class
