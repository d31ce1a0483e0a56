' Stand-in for the third-party TWAIN wrapper TWAIN.TwainLib that BrabeTro's frmMain uses (Twain with a
' WinFormsWindowMessageHook, SelectSource, Acquire, the events ImgScanned and EndingScan). Written from those
' callers only. It is a plain stand-in for a scanner: its pages are the pictures of the folder in the
' environment variable BRABETRO_TWAIN_SCANNER. SelectSource and Acquire show small modal lists over the
' hooked form; Acquire raises ImgScanned with the chosen page, then EndingScan (also when cancelled or
' without a scanner).
Imports System.IO

Namespace TwainLib
    ''' <summary>The form whose window owns the scanner's dialogs.</summary>
    Public Class WinFormsWindowMessageHook
        Friend ReadOnly Form As Form
        Public Sub New(ByVal form As Form)
            Me.Form = form
        End Sub
    End Class

    Public Class Twain
        Public Class ScanEventArgs
            Inherits EventArgs
            Public img As Drawing.Image
            Public Sub New(ByVal img As Drawing.Image)
                Me.img = img
            End Sub
        End Class

        Public Event ImgScanned(ByVal sender As Object, ByVal e As ScanEventArgs)
        Public Event EndingScan(ByVal sender As Object, ByVal e As EventArgs)

        Private ReadOnly _hook As WinFormsWindowMessageHook
        Private _source As String

        Public Sub New(ByVal hook As WinFormsWindowMessageHook)
            _hook = hook
        End Sub

        Private Shared Function Scanner() As String
            Dim folder As String = Environment.GetEnvironmentVariable("BRABETRO_TWAIN_SCANNER")
            If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return Nothing
            Return Path.GetFullPath(folder)
        End Function

        ''' <summary>A modal list over the hooked form; the index chosen, or -1 when cancelled.</summary>
        Private Function Choose(ByVal title As String, ByVal entries As IEnumerable(Of String)) As Integer
            Using f As New Form, lst As New ListBox, ok As New Button, cancel As New Button
                f.Text = title
                f.Name = "TwainStandInDialog"
                f.ClientSize = New Drawing.Size(360, 240)
                lst.SetBounds(8, 8, 344, 190)
                For Each e As String In entries
                    lst.Items.Add(e)
                Next
                If lst.Items.Count > 0 Then lst.SelectedIndex = 0
                ok.Text = "OK" : ok.DialogResult = DialogResult.OK : ok.SetBounds(196, 206, 75, 26)
                cancel.Text = "Cancel" : cancel.DialogResult = DialogResult.Cancel : cancel.SetBounds(277, 206, 75, 26)
                f.Controls.AddRange({lst, ok, cancel})
                f.AcceptButton = ok
                f.CancelButton = cancel
                If f.ShowDialog(_hook.Form) <> DialogResult.OK Then Return -1
                Return lst.SelectedIndex
            End Using
        End Function

        ''' <summary>Lets the user pick the TWAIN source; this machine has at most the one stand-in scanner.</summary>
        Public Sub SelectSource()
            Dim folder As String = Scanner()
            If folder Is Nothing Then
                MessageBox.Show(_hook.Form, "No TWAIN source is available.", "TWAIN")
                Return
            End If
            If Choose("Select Source", {"Stand-in scanner (" & folder & ")"}) = 0 Then _source = folder
        End Sub

        ''' <summary>Scans the page the user picks, then ends the scan.</summary>
        Public Sub Acquire()
            Dim folder As String = If(_source, Scanner())
            If folder IsNot Nothing AndAlso Directory.Exists(folder) Then
                Dim pages As New List(Of String)
                For Each f As String In Directory.GetFiles(folder)
                    If Array.IndexOf({".jpg", ".jpeg", ".png", ".bmp", ".gif", ".tif", ".tiff"}, Path.GetExtension(f).ToLowerInvariant) <> -1 Then pages.Add(f)
                Next
                pages.Sort(StringComparer.Ordinal)
                Dim i As Integer = Choose("Scan", pages.ConvertAll(Function(p) Path.GetFileName(p)))
                If i >= 0 Then
                    ' A copy in memory, so the page's file stays free.
                    Using s As New MemoryStream(File.ReadAllBytes(pages(i))), img As Drawing.Image = Drawing.Image.FromStream(s)
                        RaiseEvent ImgScanned(Me, New ScanEventArgs(New Drawing.Bitmap(img)))
                    End Using
                End If
            Else
                MessageBox.Show(_hook.Form, "No TWAIN source is available.", "TWAIN")
            End If
            RaiseEvent EndingScan(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
