<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UCPBox
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.components = New System.ComponentModel.Container()
        Me.Pbox = New System.Windows.Forms.PictureBox()
        Me.tScroll = New System.Windows.Forms.Timer(Me.components)
        Me.tScroll2 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.Pbox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Pbox
        '
        Me.Pbox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Pbox.Location = New System.Drawing.Point(0, 0)
        Me.Pbox.Name = "Pbox"
        Me.Pbox.Size = New System.Drawing.Size(410, 425)
        Me.Pbox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.Pbox.TabIndex = 4
        Me.Pbox.TabStop = False
        '
        'tScroll
        '
        Me.tScroll.Interval = 200
        '
        'tScroll2
        '
        Me.tScroll2.Interval = 300
        '
        'UCPBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Pbox)
        Me.Name = "UCPBox"
        Me.Size = New System.Drawing.Size(410, 425)
        CType(Me.Pbox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents Pbox As System.Windows.Forms.PictureBox
    Friend WithEvents tScroll As System.Windows.Forms.Timer
    Friend WithEvents tScroll2 As System.Windows.Forms.Timer
End Class
