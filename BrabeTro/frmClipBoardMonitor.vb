Imports LibBrabeTro

''' <summary>
''' Watches the clipboard for the main form, which enables Paste by what the clipboard holds. The
''' form is never shown: its timer compares the clipboard's data formats once a second and raises
''' ClipboardChanged when they differ from the last look. Polling works alike on Windows and under
''' Mono, which has no clipboard viewer chain.
''' </summary>
Public Class frmClipBoardMonitor

    Public Event ClipboardChanged(ByVal sender As Object, ByVal e As ClipBoardEventArgs)

    Private _LastFormats As String = ""

    Public Sub New()
        InitializeComponent()
        _LastFormats = ClipboardFormats()
        TimerClipboard.Start()
    End Sub

    ''' <summary>
    ''' The clipboard's formats as one string; "" when it is empty or cannot be read now.
    ''' </summary>
    Private Function ClipboardFormats() As String
        Try
            Dim d As IDataObject = Clipboard.GetDataObject()
            If d Is Nothing Then Return ""
            Return String.Join("|", d.GetFormats())
        Catch ex As System.Runtime.InteropServices.ExternalException
            ' Another program holds the clipboard; the next tick looks again.
            Return _LastFormats
        Catch ex As Exception
            ' Mono cannot read what another program offers (xclip answers every format with its text): nothing to paste.
            Return ""
        End Try
    End Function

    Private Sub TimerClipboard_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerClipboard.Tick
        If ClsGlobal.gShutdown Then TimerClipboard.Stop() : Exit Sub
        Dim Formats As String = ClipboardFormats()
        If Formats <> _LastFormats Then
            _LastFormats = Formats
            RaiseEvent ClipboardChanged(Me, New ClipBoardEventArgs(IntPtr.Zero, IntPtr.Zero))
        End If
    End Sub
End Class
